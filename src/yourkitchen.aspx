<%@ Page Inherits="Sydavia.yourkitchen" AutoEventWireup="false" MasterPageFile="~/main.Master" Title="Your Kitchen" %>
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
    <asp:UpdatePanel ID="up_retailer_info" runat="server">
        <ContentTemplate>
            <h1><asp:Label ID="lbl_your_kitchen_title" runat="server" /></h1>
            <asp:BulletedList ID="bl_info_tabs" runat="server" DisplayMode="LinkButton" />
            <asp:Panel ID="pnl_range_info_description" runat="server">
                <asp:Literal ID="lit_range_description" runat="server" />
                <asp:Image ID="img_bespoke_painted" runat="server" AlternateText="Bespoke painted" />
                <asp:Image ID="img_tailored_fit" runat="server" AlternateText="Tailored fit" />
                <asp:BulletedList ID="bl_features" runat="server" DataTextField="feature_name" />
            </asp:Panel>
            <asp:Panel ID="pnl_range_info_finish_type" runat="server">
                <asp:Literal ID="lit_finish_type_description" runat="server" />
                <asp:Repeater ID="rpt_finish_type_products" runat="server">
                    <ItemTemplate>
                        <div id="div_finish" runat="server"></div>
                        <div id="div_stocked_finish" runat="server">Stocked</div>
                        <asp:Label ID="lbl_product_name" runat="server" />
                    </ItemTemplate>
                    <FooterTemplate><asp:Label ID="lbl_product_displays_empty" runat="server" Visible="false" Text="No finishes." /></FooterTemplate>
                </asp:Repeater>
            </asp:Panel>
            <asp:Panel ID="pnl_range_info_doors" runat="server">
                <asp:Repeater ID="rpt_doors" runat="server">
                    <ItemTemplate>
                        <img id="img_door" runat="server" alt="" />
                        <asp:Label ID="lbl_door_name" runat="server" />
                    </ItemTemplate>
                    <FooterTemplate><asp:Label ID="lbl_doors_empty" runat="server" Visible="false" Text="No doors." /></FooterTemplate>
                </asp:Repeater>
            </asp:Panel>
        </ContentTemplate>
    </asp:UpdatePanel>
    <p><asp:HyperLink ID="hyp_retailer_information" runat="server" /> <asp:Label ID="lbl_retailer_information" runat="server" /></p>
    <asp:BulletedList ID="bl_associated_ranges" runat="server" DisplayMode="HyperLink" />
    <p><asp:LinkButton ID="lb_display_search" runat="server" /> <asp:Label ID="lbl_display_search_text" runat="server" /></p>
    <asp:PlaceHolder ID="ph_related_items_other_kitchens_by_products" runat="server">
        <asp:Label ID="lbl_other_your_kitchens_title_single_item" runat="server" Text="Other kitchens with this range" />
        <asp:Label ID="lbl_other_your_kitchens_title_multiple_items" runat="server" Text="Other kitchens with these ranges" />
        <asp:BulletedList ID="bl_other_kitchens_by_product" runat="server" DisplayMode="HyperLink" />
    </asp:PlaceHolder>
    <asp:PlaceHolder ID="ph_other_kitchens" runat="server">
        <h2>Other kitchens by <asp:Label ID="lbl_other_kitchens_company_name" runat="server" /></h2>
        <asp:Repeater ID="rpt_slider_slides" runat="server">
            <ItemTemplate>
                <div id="div_slide_image_container" runat="server" class="slide"><asp:Label ID="lbl_slide_caption" runat="server" /></div>
            </ItemTemplate>
        </asp:Repeater>
    </asp:PlaceHolder>
    <p><asp:HyperLink ID="hyp_back" runat="server" NavigateUrl="~/YourKitchens" Text="Back" /><asp:Label ID="lbl_back_link_text" runat="server" /></p>
</asp:Content>
