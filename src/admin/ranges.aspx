<%@ Page Inherits="Sydavia.ranges" AutoEventWireup="false" MasterPageFile="~/admin.Master" %>
<%@ Register TagPrefix="uc" TagName="filter_v1" Src="~/controls/filter_v1.ascx" %>
<%@ Register TagPrefix="uc" TagName="save_controller_v1" Src="~/controls/save_controller_v1.ascx" %>
<%@ Register TagPrefix="uc" TagName="audit_v1" Src="~/controls/audit_v1.ascx" %>
<%@ Register TagPrefix="uc" TagName="list_v2" Src="~/controls/list_v2.ascx" %>
<%@ Register TagPrefix="uc" TagName="export_v1" Src="~/controls/export_v1.ascx" %>
<asp:Content ContentPlaceHolderID="cph_admin_body" runat="server">
    <h1>Ranges</h1>
    <uc:filter_v1 ID="filter_v1_collections" runat="server" listbox_title="All collections" listbox_content_type="Sydavia.coll" listbox_item_text_values="collection_name" listbox_item_text_format="item_0" listbox_item_sort_order="item_0 ASC" child_filter_column="collection_id" />
    <uc:save_controller_v1 ID="save_controller_1" runat="server" />
    <uc:audit_v1 ID="adt_1" runat="server" />
    <uc:list_v2 ID="list_v2_ranges" runat="server" list_content_type="Sydavia.range" list_family="Sydavia.product,Sydavia.range_feature,Sydavia.range_unit,Sydavia.range_fader_image,Sydavia.range_product_image,Sydavia.range_literature" list_item_text_values="range_name,range_code,collection_name" list_item_text_format="item_0 (item_1) - item_2" list_item_sort_order="item_0 ASC" list_item_click_mode="1" activate_add_button="true" list_title="Ranges" instructor_ids="filter_v1_collections" />
    <uc:export_v1 ID="exp_1" runat="server" target_control_id="list_v2_ranges" excluded_properties="lock_timestamp,lock_user_id" />
</asp:Content>
