<%@ Page Inherits="Sydavia.display_search" AutoEventWireup="false" MasterPageFile="~/main.Master" Title="Find a display" %>
<asp:Content ContentPlaceHolderID="main_content" runat="server">
    <asp:UpdatePanel ID="up_range_search" runat="server">
        <ContentTemplate>
            <asp:PlaceHolder ID="ph_search_title" runat="server"><h1>Find a display</h1></asp:PlaceHolder>
            <asp:PlaceHolder ID="ph_search_results_title" runat="server"><h1>Retailers displaying <asp:Label ID="lbl_search_term_1" runat="server" /> near <asp:Label ID="lbl_search_term_2" runat="server" /></h1></asp:PlaceHolder>
            <asp:PlaceHolder ID="ph_search_form" runat="server">
                <p>Postcode <asp:TextBox ID="tb_display_search_postcode" runat="server" /></p>
                <asp:PlaceHolder ID="ph_no_criteria_selected" runat="server"><p>Please enter a postcode and choose at least one range.</p></asp:PlaceHolder>
                <asp:Repeater ID="rpt_collections" runat="server">
                    <ItemTemplate>
                        <h2><asp:Label ID="lbl_collection_name" runat="server" /></h2>
                        <div id="div_panel_content" runat="server"></div>
                    </ItemTemplate>
                </asp:Repeater>
                <asp:Button ID="btn_display_search" runat="server" Text="Search" />
            </asp:PlaceHolder>
            <asp:PlaceHolder ID="ph_search_results" runat="server">
                <p><asp:LinkButton ID="lb_search_again" runat="server" Text="Search again" /></p>
                <asp:PlaceHolder ID="ph_premium_results" runat="server">
                    <h2>Sydavia Premium retailers</h2>
                    <asp:Repeater ID="rpt_search_results_premium" runat="server">
                        <ItemTemplate>
                            <div class="retailer premium">
                                <h3><asp:HyperLink ID="hyp_retailer" runat="server" /></h3>
                                <asp:Image ID="img_retailer_premium" runat="server" AlternateText="Sydavia Premium" />
                                <p><asp:Label ID="lbl_retailer_distance" runat="server" /> miles</p>
                                <asp:BulletedList ID="bl_matching_ranges" runat="server" />
                                <p><asp:Literal ID="lit_retailer_full_address" runat="server" /></p>
                                <p><asp:Label ID="lbl_retailer_telephone" runat="server" /></p>
                                <asp:HyperLink ID="hyp_go_to_retailer" runat="server" Text="View retailer" />
                            </div>
                        </ItemTemplate>
                    </asp:Repeater>
                </asp:PlaceHolder>
                <asp:PlaceHolder ID="ph_non_premium_results" runat="server">
                    <h2>Retailers with displays</h2>
                    <asp:Repeater ID="rpt_search_results_non_premium" runat="server">
                        <ItemTemplate>
                            <div class="retailer">
                                <h3><asp:HyperLink ID="hyp_retailer" runat="server" /></h3>
                                <p><asp:Label ID="lbl_retailer_distance" runat="server" /> miles</p>
                                <asp:BulletedList ID="bl_matching_ranges" runat="server" />
                                <p><asp:Literal ID="lit_retailer_full_address" runat="server" /></p>
                                <p><asp:Label ID="lbl_retailer_telephone" runat="server" /></p>
                                <asp:HyperLink ID="hyp_go_to_retailer" runat="server" Text="View retailer" />
                            </div>
                        </ItemTemplate>
                    </asp:Repeater>
                </asp:PlaceHolder>
                <asp:PlaceHolder ID="ph_no_results" runat="server"><p>No retailers display those ranges near that postcode.</p></asp:PlaceHolder>
            </asp:PlaceHolder>
        </ContentTemplate>
    </asp:UpdatePanel>
</asp:Content>
