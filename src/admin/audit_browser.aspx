<%@ Page Inherits="Sydavia.audit_browser" AutoEventWireup="false" MasterPageFile="~/admin.Master" %>
<%@ Register TagPrefix="uc" TagName="filter_v1" Src="~/controls/filter_v1.ascx" %>
<%@ Register TagPrefix="uc" TagName="audit_browser_v1" Src="~/controls/audit_browser_v1.ascx" %>
<asp:Content ContentPlaceHolderID="cph_admin_body" runat="server">
    <h1>Audit browser</h1>
    <uc:filter_v1 ID="filter_v1_users" runat="server" listbox_title="Choose a user" listbox_content_type="Sydavia.user_base" listbox_item_text_values="first_name,surname" listbox_item_text_format="item_0 item_1" listbox_item_sort_order="item_0 ASC, item_1 ASC" child_filter_column="user_id" />
    <uc:filter_v1 ID="filter_v1_audit_items" runat="server" listbox_title="Choose an item type" listbox_content_type="Sydavia.audit_item" listbox_item_text_values="option_name" listbox_item_text_format="item_0" listbox_item_sort_order="" child_filter_column="item_name" />
    <uc:audit_browser_v1 ID="audit_browser_1" runat="server" instructor_ids="filter_v1_users,filter_v1_audit_items" />
</asp:Content>
