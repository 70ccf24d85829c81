<%@ Page Inherits="Sydavia.news_story" AutoEventWireup="false" MasterPageFile="~/main.Master" Title="News" %>
<asp:Content ContentPlaceHolderID="main_head" runat="server">
    <meta id="og_meta_title" runat="server" property="og:title" content="" />
    <meta id="og_meta_image" runat="server" property="og:image" content="" />
    <meta id="og_meta_url" runat="server" property="og:url" content="" />
    <meta id="og_meta_type" runat="server" property="og:type" content="" />
    <meta id="og_meta_description" runat="server" property="og:description" content="" />
    <meta id="fb_meta_app_id" runat="server" property="fb:app_id" content="" />
</asp:Content>
<asp:Content ContentPlaceHolderID="main_content" runat="server">
    <div id="slider_1" style="height:400px; background-size:cover"></div>
    <p id="label"></p>
    <asp:UpdatePanel ID="up_news_story_info" runat="server">
        <ContentTemplate>
            <h1><asp:Label ID="lbl_news_headline" runat="server" /></h1>
            <asp:BulletedList ID="bl_info_tabs" runat="server" />
            <asp:Panel ID="pnl_news_info_description" runat="server">
                <asp:Literal ID="lit_news_introduction" runat="server" />
                <asp:Literal ID="lit_news_story" runat="server" />
                <asp:Literal ID="lit_news_quote" runat="server" />
                <asp:Literal ID="lit_news_quote_name" runat="server" />
            </asp:Panel>
        </ContentTemplate>
    </asp:UpdatePanel>
    <asp:PlaceHolder ID="ph_related_items_retailer" runat="server">
        <p><asp:HyperLink ID="hyp_retailer_information" runat="server" /><asp:Label ID="lbl_retailer_information" runat="server" /></p>
    </asp:PlaceHolder>
    <asp:PlaceHolder ID="ph_related_items_ranges" runat="server">
        <asp:BulletedList ID="bl_associated_ranges" runat="server" DisplayMode="HyperLink" />
    </asp:PlaceHolder>
    <asp:PlaceHolder ID="ph_related_empty" runat="server"><p id="related_empty">No related items.</p></asp:PlaceHolder>
    <p><asp:HyperLink ID="hyp_back" runat="server" NavigateUrl="~/News" Text="Back" /><asp:Label ID="lbl_back_link_text" runat="server" /></p>
</asp:Content>
