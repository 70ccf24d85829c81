<%@ Page Inherits="Sydavia.finish_types" AutoEventWireup="false" MasterPageFile="~/admin.Master" %>
<%@ Register TagPrefix="uc" TagName="save_controller_v1" Src="~/controls/save_controller_v1.ascx" %>
<%@ Register TagPrefix="uc" TagName="audit_v1" Src="~/controls/audit_v1.ascx" %>
<%@ Register TagPrefix="uc" TagName="list_v2" Src="~/controls/list_v2.ascx" %>
<%@ Register TagPrefix="uc" TagName="export_v1" Src="~/controls/export_v1.ascx" %>
<asp:Content ContentPlaceHolderID="cph_admin_body" runat="server">
    <h1>Finish types</h1>
    <uc:save_controller_v1 ID="save_controller_1" runat="server" />
    <uc:audit_v1 ID="adt_1" runat="server" />
    <uc:list_v2 ID="list_v2_finish_types" runat="server" list_content_type="Sydavia.finish_type" list_family="Sydavia.finish_type_finish" list_item_text_values="name,readable_finish_type_include_in_name" list_item_text_format="item_0 (item_1)" list_item_sort_order="item_0 ASC" list_item_click_mode="1" activate_add_button="true" list_title="Finish types" />
    <uc:export_v1 ID="exp_1" runat="server" target_control_id="list_v2_finish_types" excluded_properties="lock_timestamp,lock_user_id" />
</asp:Content>
