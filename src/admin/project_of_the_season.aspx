<%@ Page Inherits="Sydavia.project_of_the_season1" AutoEventWireup="false" MasterPageFile="~/admin.Master" %>
<%@ Register TagPrefix="uc" TagName="filter_v1" Src="~/controls/filter_v1.ascx" %>
<%@ Register TagPrefix="uc" TagName="save_controller_v1" Src="~/controls/save_controller_v1.ascx" %>
<%@ Register TagPrefix="uc" TagName="audit_v1" Src="~/controls/audit_v1.ascx" %>
<%@ Register TagPrefix="uc" TagName="list_v2" Src="~/controls/list_v2.ascx" %>
<%@ Register TagPrefix="uc" TagName="export_v1" Src="~/controls/export_v1.ascx" %>
<asp:Content ContentPlaceHolderID="cph_admin_body" runat="server">
    <h1>Project of the season</h1>
    <uc:filter_v1 ID="filter_v1_project_type" runat="server" listbox_title="All project types" listbox_content_type="Sydavia.pos_type" listbox_item_text_values="option_name" listbox_item_text_format="item_0" listbox_item_sort_order="" child_filter_column="pos.project_type" />
    <uc:save_controller_v1 ID="save_controller_1" runat="server" />
    <uc:audit_v1 ID="adt_1" runat="server" />
    <uc:list_v2 ID="list_v2_pos" runat="server" list_content_type="Sydavia.project_of_the_season" list_family="" list_item_text_values="season_title,season_start_date" list_item_text_format="item_0 (item_1)" list_item_sort_order="item_0 ASC" list_item_click_mode="1" activate_add_button="true" list_title="Projects of the season" instructor_ids="filter_v1_project_type" />
    <uc:export_v1 ID="exp_1" runat="server" target_control_id="list_v2_pos" excluded_properties="lock_timestamp,lock_user_id" />
</asp:Content>
