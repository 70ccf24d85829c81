<%@ Page Inherits="Sydavia.retailers" AutoEventWireup="false" MasterPageFile="~/admin.Master" %>
<%@ Register TagPrefix="uc" TagName="filter_v1" Src="~/controls/filter_v1.ascx" %>
<%@ Register TagPrefix="uc" TagName="save_controller_v1" Src="~/controls/save_controller_v1.ascx" %>
<%@ Register TagPrefix="uc" TagName="audit_v1" Src="~/controls/audit_v1.ascx" %>
<%@ Register TagPrefix="uc" TagName="list_v2" Src="~/controls/list_v2.ascx" %>
<%@ Register TagPrefix="uc" TagName="export_v1" Src="~/controls/export_v1.ascx" %>
<asp:Content ContentPlaceHolderID="cph_admin_body" runat="server">
    <h1>Retailers</h1>
    <uc:filter_v1 ID="filter_v1_retailer_premium_status" runat="server" listbox_title="All premium statuses" listbox_content_type="Sydavia.retailer_premium_status" listbox_item_text_values="option_name" listbox_item_text_format="item_0" listbox_item_sort_order="" child_filter_column="sydavia_premium" />
    <uc:filter_v1 ID="filter_v1_retailer_display_count" runat="server" listbox_title="All display counts" listbox_content_type="Sydavia.retailer_display_count" listbox_item_text_values="option_name" listbox_item_text_format="item_0" listbox_item_sort_order="" child_filter_column="has_displays" />
    <uc:save_controller_v1 ID="save_controller_1" runat="server" />
    <uc:audit_v1 ID="adt_1" runat="server" />
    <uc:list_v2 ID="list_v2_retailers" runat="server" list_content_type="Sydavia.retailer" list_family="Sydavia.retailer_display,Sydavia.retailer_user,Sydavia.library_permission" list_item_text_values="name,account_number" list_item_text_format="item_0 (item_1)" list_item_sort_order="item_0 ASC" list_item_click_mode="1" activate_add_button="true" list_title="Retailers" instructor_ids="filter_v1_retailer_premium_status,filter_v1_retailer_display_count" />
    <uc:export_v1 ID="exp_1" runat="server" target_control_id="list_v2_retailers" excluded_properties="lock_timestamp,lock_user_id" />
</asp:Content>
