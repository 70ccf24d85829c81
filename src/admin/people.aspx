<%@ Page Inherits="Sydavia.people" AutoEventWireup="false" MasterPageFile="~/admin.Master" %>
<%@ Register TagPrefix="uc" TagName="filter_v1" Src="~/controls/filter_v1.ascx" %>
<%@ Register TagPrefix="uc" TagName="save_controller_v1" Src="~/controls/save_controller_v1.ascx" %>
<%@ Register TagPrefix="uc" TagName="audit_v1" Src="~/controls/audit_v1.ascx" %>
<%@ Register TagPrefix="uc" TagName="list_v2" Src="~/controls/list_v2.ascx" %>
<%@ Register TagPrefix="uc" TagName="export_v1" Src="~/controls/export_v1.ascx" %>
<asp:Content ContentPlaceHolderID="cph_admin_body" runat="server">
    <h1>Users</h1>
    <uc:filter_v1 ID="filter_v1_user_types" runat="server" listbox_title="All user types" listbox_content_type="Sydavia.user_type" listbox_item_text_values="type_name" listbox_item_text_format="item_0" listbox_item_sort_order="item_0 ASC" child_filter_column="user_base.user_type" />
    <uc:save_controller_v1 ID="save_controller_1" runat="server" />
    <uc:audit_v1 ID="adt_1" runat="server" />
    <uc:list_v2 ID="list_v2_people" runat="server" list_content_type="Sydavia.user_base" list_family="" list_item_text_values="surname,first_name" list_item_text_format="item_0, item_1" list_item_sort_order="item_0 ASC, item_1 ASC" list_item_click_mode="1" activate_add_button="true" list_title="Users" instructor_ids="filter_v1_user_types" />
    <uc:export_v1 ID="exp_1" runat="server" target_control_id="list_v2_people" excluded_properties="lock_timestamp,lock_user_id,password,salt,reset_token,session_id" />
</asp:Content>
