<%@ Page Inherits="Sydavia.find_a_retailer" AutoEventWireup="false" MasterPageFile="~/main.Master" Title="Find a retailer" %>
<asp:Content ContentPlaceHolderID="main_content" runat="server">
    <h1>Find a retailer</h1>
    <asp:PlaceHolder ID="ph_slider_and_intro" runat="server"><p>Enter a town or postcode to find your nearest Sydavia retailers.</p></asp:PlaceHolder>
    <p>
        <asp:TextBox ID="tb_find_retailer" runat="server" />
        <asp:Button ID="btn_find_a_retailer" runat="server" Text="Find" />
        <asp:Button ID="btn_use_current_location" runat="server" Text="Use my current location" UseSubmitBehavior="false" OnClientClick="use_current_location(); return false;" />
        <asp:Button ID="btn_auto_use_current_location" runat="server" ClientIDMode="Static" Text="Search" style="display:none" />
        <asp:HiddenField ID="hf_current_location_latitude" runat="server" ClientIDMode="Static" />
        <asp:HiddenField ID="hf_current_location_longitude" runat="server" ClientIDMode="Static" />
    </p>
    <script type="text/javascript">
        function use_current_location() {
            navigator.geolocation.getCurrentPosition(function (position) {
                document.getElementById('hf_current_location_latitude').value = position.coords.latitude;
                document.getElementById('hf_current_location_longitude').value = position.coords.longitude;
                document.getElementById('btn_auto_use_current_location').click();
            });
        }
    </script>
    <asp:PlaceHolder ID="ph_results_content" runat="server">
        <asp:PlaceHolder ID="ph_premium_results" runat="server">
            <h2>Sydavia Premium retailers</h2>
            <asp:Repeater ID="rpt_search_results_premium" runat="server">
                <ItemTemplate>
                    <div class="retailer premium">
                        <h3><asp:HyperLink ID="hyp_retailer" runat="server" /></h3>
                        <asp:Image ID="img_retailer_premium" runat="server" AlternateText="Sydavia Premium" />
                        <p><asp:Label ID="lbl_retailer_distance" runat="server" /> miles</p>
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
                        <p><asp:Literal ID="lit_retailer_full_address" runat="server" /></p>
                        <p><asp:Label ID="lbl_retailer_telephone" runat="server" /></p>
                        <asp:HyperLink ID="hyp_go_to_retailer" runat="server" Text="View retailer" />
                    </div>
                </ItemTemplate>
            </asp:Repeater>
        </asp:PlaceHolder>
        <asp:PlaceHolder ID="ph_no_results" runat="server">
            <h2>No retailers found</h2>
            <asp:PlaceHolder ID="ph_no_retailers_found_in_area" runat="server"><p>We could not find a retailer near <asp:Literal ID="lit_no_retailers_near_location" runat="server" />.</p></asp:PlaceHolder>
            <asp:PlaceHolder ID="ph_search_area_too_wide" runat="server"><p>That area is too wide; please enter a town or postcode.</p></asp:PlaceHolder>
            <asp:PlaceHolder ID="ph_no_location_matches_for_search_term" runat="server"><p>We could not find a place called <asp:Literal ID="lit_no_location_matches_for_search_term" runat="server" />.</p></asp:PlaceHolder>
        </asp:PlaceHolder>
    </asp:PlaceHolder>
</asp:Content>
