<%@ Page Inherits="Sydavia.finishes" AutoEventWireup="false" MasterPageFile="~/admin.Master" %>
<%@ Register TagPrefix="uc" TagName="filter_v1" Src="~/controls/filter_v1.ascx" %>
<%@ Register TagPrefix="uc" TagName="save_controller_v1" Src="~/controls/save_controller_v1.ascx" %>
<%@ Register TagPrefix="uc" TagName="audit_v1" Src="~/controls/audit_v1.ascx" %>
<%@ Register TagPrefix="uc" TagName="list_v2" Src="~/controls/list_v2.ascx" %>
<%@ Register TagPrefix="uc" TagName="export_v1" Src="~/controls/export_v1.ascx" %>
<asp:Content ContentPlaceHolderID="cph_admin_body" runat="server">
    <h1>Finishes</h1>
    <uc:filter_v1 ID="filter_v1_finish_types" runat="server" listbox_title="All finish types" listbox_content_type="Sydavia.finish_type" listbox_item_text_values="name" listbox_item_text_format="item_0" listbox_item_sort_order="item_0 ASC" child_filter_column="finishes.finish_type_id" />
    <uc:filter_v1 ID="filter_v1_finish_active" runat="server" listbox_title="Active and inactive" listbox_content_type="Sydavia.active_status" listbox_item_text_values="option_name" listbox_item_text_format="item_0" listbox_item_sort_order="" child_filter_column="finishes.active" />
    <uc:save_controller_v1 ID="save_controller_1" runat="server" />
    <uc:audit_v1 ID="adt_1" runat="server" />
    <uc:list_v2 ID="list_v2_finishes" runat="server" list_content_type="Sydavia.finish" list_family="Sydavia.finish_product" list_item_text_values="finish_name,finish_type_name" list_item_text_format="item_1 item_0" list_item_sort_order="item_0 ASC" list_item_click_mode="1" activate_add_button="true" list_title="Finishes" instructor_ids="filter_v1_finish_types,filter_v1_finish_active" />
    <uc:export_v1 ID="exp_1" runat="server" target_control_id="list_v2_finishes" excluded_properties="lock_timestamp,lock_user_id" />
</asp:Content>
