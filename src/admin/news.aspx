<%@ Page Inherits="Sydavia.news1" AutoEventWireup="false" MasterPageFile="~/admin.Master" %>
<%@ Register TagPrefix="uc" TagName="save_controller_v1" Src="~/controls/save_controller_v1.ascx" %>
<%@ Register TagPrefix="uc" TagName="audit_v1" Src="~/controls/audit_v1.ascx" %>
<%@ Register TagPrefix="uc" TagName="list_v2" Src="~/controls/list_v2.ascx" %>
<%@ Register TagPrefix="uc" TagName="export_v1" Src="~/controls/export_v1.ascx" %>
<asp:Content ContentPlaceHolderID="cph_admin_body" runat="server">
    <h1>News</h1>
    <uc:save_controller_v1 ID="save_controller_1" runat="server" />
    <uc:audit_v1 ID="adt_1" runat="server" />
    <uc:list_v2 ID="list_v2_news" runat="server" list_content_type="Sydavia.news" list_family="Sydavia.news_fader_image,Sydavia.news_product" list_item_text_values="headline" list_item_text_format="item_0" list_item_sort_order="item_0 ASC" list_item_click_mode="1" activate_add_button="true" list_title="News" />
    <uc:export_v1 ID="exp_1" runat="server" target_control_id="list_v2_news" excluded_properties="lock_timestamp,lock_user_id" />
</asp:Content>
