<%@ Page Inherits="Sydavia.your_projects" AutoEventWireup="false" MasterPageFile="~/admin.Master" %>
<%@ Register TagPrefix="uc" TagName="filter_v1" Src="~/controls/filter_v1.ascx" %>
<%@ Register TagPrefix="uc" TagName="save_controller_v1" Src="~/controls/save_controller_v1.ascx" %>
<%@ Register TagPrefix="uc" TagName="audit_v1" Src="~/controls/audit_v1.ascx" %>
<%@ Register TagPrefix="uc" TagName="list_v2" Src="~/controls/list_v2.ascx" %>
<%@ Register TagPrefix="uc" TagName="export_v1" Src="~/controls/export_v1.ascx" %>
<asp:Content ContentPlaceHolderID="cph_admin_body" runat="server">
    <h1>Your kitchens</h1>
    <uc:filter_v1 ID="filter_v1_retailers" runat="server" listbox_title="All retailers" listbox_content_type="Sydavia.retailer" listbox_item_text_values="name,account_number" listbox_item_text_format="item_0 (item_1)" listbox_item_sort_order="item_0 ASC" child_filter_column="your_projects.retailer_id" />
    <uc:save_controller_v1 ID="save_controller_1" runat="server" />
    <uc:audit_v1 ID="adt_1" runat="server" />
    <uc:list_v2 ID="list_v2_your_projects" runat="server" list_content_type="Sydavia.your_project" list_family="Sydavia.your_project_product,Sydavia.your_project_fader_image,Sydavia.your_project_fb_post" list_item_text_values="retailer_name,project_date" list_item_text_format="item_0 - item_1" list_item_sort_order="item_0 ASC" list_item_click_mode="1" activate_add_button="true" list_title="Your projects" instructor_ids="filter_v1_retailers" />
    <uc:export_v1 ID="exp_1" runat="server" target_control_id="list_v2_your_projects" excluded_properties="lock_timestamp,lock_user_id" />
</asp:Content>
