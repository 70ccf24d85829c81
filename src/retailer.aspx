<%@ Page Inherits="Sydavia.retailer1" AutoEventWireup="false" MasterPageFile="~/main.Master" Title="Retailer" %>
<asp:Content ContentPlaceHolderID="main_content" runat="server">
    <p><asp:HyperLink ID="hyp_back" runat="server" NavigateUrl="~/find-a-retailer">Back<asp:Label ID="lbl_back_link_text" runat="server" Text=" to retailer search" /></asp:HyperLink></p>
    <asp:UpdatePanel ID="up_retailer_info" runat="server">
        <ContentTemplate>
            <h1><asp:Label ID="lbl_retailer_name" runat="server" /></h1>
            <p><asp:Label ID="lbl_retailer_title_city" runat="server" /></p>
            <asp:BulletedList ID="bl_info_tabs" runat="server" DisplayMode="LinkButton" />
            <asp:Panel ID="pnl_retailer_info_about" runat="server"><asp:Literal ID="lit_retailer_description" runat="server" /></asp:Panel>
            <asp:Panel ID="pnl_retailer_info_displays" runat="server">
                <asp:Repeater ID="rpt_retailer_displays" runat="server">
                    <ItemTemplate><p><asp:HyperLink ID="hyp_retailer_display" runat="server" /></p></ItemTemplate>
                    <FooterTemplate><asp:Label ID="lbl_retailer_displays_empty" runat="server" Visible="false" Text="This retailer has no displays listed." /></FooterTemplate>
                </asp:Repeater>
            </asp:Panel>
        </ContentTemplate>
    </asp:UpdatePanel>
    <h2>Contact</h2>
    <p id="p_premium_logo" runat="server"><asp:Image ID="img_retailer_premium" runat="server" AlternateText="Sydavia Premium" /></p>
    <p><asp:Label ID="lbl_contact_details_retailer_name" runat="server" /><br /><asp:Literal ID="lit_retailer_full_address" runat="server" /></p>
    <p><asp:Label ID="lbl_retailer_telephone" runat="server" /></p>
    <asp:UpdatePanel ID="up_contact_retailer" runat="server">
        <ContentTemplate>
            <asp:PlaceHolder ID="ph_email_this_retailer" runat="server">
                <p><asp:LinkButton ID="lb_email_this_retailer" runat="server" CausesValidation="false" /><asp:HyperLink ID="hyp_email_retailer" runat="server" style="display:none" /></p>
            </asp:PlaceHolder>
        </ContentTemplate>
    </asp:UpdatePanel>
    <asp:PlaceHolder ID="ph_retailer_website_link" runat="server"><p><asp:HyperLink ID="hyp_retailer_website" runat="server" Target="_blank" /></p></asp:PlaceHolder>
    <asp:PlaceHolder ID="ph_opening_hours" runat="server">
        <h2>Opening hours</h2>
        <p>Monday <asp:Label ID="lbl_retailer_opening_hours_mon" runat="server" /><br />
        Tuesday <asp:Label ID="lbl_retailer_opening_hours_tue" runat="server" /><br />
        Wednesday <asp:Label ID="lbl_retailer_opening_hours_wed" runat="server" /><br />
        Thursday <asp:Label ID="lbl_retailer_opening_hours_thur" runat="server" /><br />
        Friday <asp:Label ID="lbl_retailer_opening_hours_fri" runat="server" /><br />
        Saturday <asp:Label ID="lbl_retailer_opening_hours_sat" runat="server" /><br />
        Sunday <asp:Label ID="lbl_retailer_opening_hours_sun" runat="server" /></p>
    </asp:PlaceHolder>
    <h2>Related news</h2>
    <asp:PlaceHolder ID="ph_related_content_empty" runat="server"><p>No related news.</p></asp:PlaceHolder>
    <asp:PlaceHolder ID="ph_related_content" runat="server"><asp:BulletedList ID="bl_associated_news" runat="server" DisplayMode="HyperLink" /></asp:PlaceHolder>
    <asp:PlaceHolder ID="ph_other_kitchens" runat="server">
        <h2>Other kitchens by <asp:Label ID="lbl_other_kitchens_company_name" runat="server" /></h2>
        <asp:Repeater ID="rpt_slider_slides" runat="server">
            <ItemTemplate><div id="div_slide_image_container" runat="server"><asp:Label ID="lbl_slide_caption" runat="server" /></div></ItemTemplate>
        </asp:Repeater>
    </asp:PlaceHolder>
    <asp:Panel ID="pnl_form_feedback" runat="server" Visible="false">
        <asp:ValidationSummary ID="validation_summary_popup" runat="server" />
        <asp:LinkButton ID="lb_form_feedback_continue" runat="server" CausesValidation="false" Text="Continue" />
    </asp:Panel>
</asp:Content>
