<%@ Page Inherits="Sydavia.kitchen_search" AutoEventWireup="false" MasterPageFile="~/main.Master" Title="Your Kitchens Search" %>
<asp:Content ContentPlaceHolderID="main_content" runat="server">
    <asp:UpdatePanel ID="up_range_search" runat="server">
        <ContentTemplate>
            <asp:PlaceHolder ID="ph_search_title" runat="server"><h1>Search your kitchens</h1></asp:PlaceHolder>
            <asp:PlaceHolder ID="ph_search_results_title" runat="server"><h1>Kitchens matching <asp:Label ID="lbl_search_terms" runat="server" /></h1></asp:PlaceHolder>
            <asp:PlaceHolder ID="ph_search_form" runat="server">
                <h2>Finish types</h2>
                <asp:PlaceHolder ID="ph_checkboxes_finish_types" runat="server" />
                <h2>Features</h2>
                <asp:PlaceHolder ID="ph_checkboxes_features" runat="server" />
                <asp:Button ID="btn_kitchen_search" runat="server" Text="Search" />
                <asp:PlaceHolder ID="ph_no_criteria_selected" runat="server"><p id="no_criteria">Please tick at least one finish type or feature.</p></asp:PlaceHolder>
            </asp:PlaceHolder>
            <asp:PlaceHolder ID="ph_search_results" runat="server">
                <asp:LinkButton ID="lb_search_again" runat="server" Text="Search again" />
                <asp:Repeater ID="rpt_search_results" runat="server">
                    <ItemTemplate>
                        <div class="search_result">
                            <asp:Image ID="img_kitchen" runat="server" />
                            <asp:HyperLink ID="hyp_your_kitchen_title" runat="server" />
                            <asp:BulletedList ID="bl_matching_feature_names" runat="server" />
                            <asp:HyperLink ID="hyp_go_to_your_kitchen" runat="server" Text="View this kitchen" />
                        </div>
                    </ItemTemplate>
                </asp:Repeater>
                <asp:PlaceHolder ID="ph_no_results" runat="server"><p id="no_results">No kitchens match your search.</p></asp:PlaceHolder>
            </asp:PlaceHolder>
        </ContentTemplate>
    </asp:UpdatePanel>
</asp:Content>
