<%@ Page Inherits="Sydavia.range_search" AutoEventWireup="false" MasterPageFile="~/main.Master" Title="Range Search" %>
<asp:Content ContentPlaceHolderID="main_content" runat="server">
    <asp:UpdatePanel ID="up_range_search" runat="server">
        <ContentTemplate>
            <asp:PlaceHolder ID="ph_search_title" runat="server"><h1>Range Search</h1></asp:PlaceHolder>
            <asp:PlaceHolder ID="ph_search_results_title" runat="server"><h1>Ranges matching <asp:Label ID="lbl_search_terms" runat="server" /></h1></asp:PlaceHolder>
            <asp:PlaceHolder ID="ph_search_form" runat="server">
                <h2>Finish types</h2>
                <asp:PlaceHolder ID="ph_checkboxes_finish_types" runat="server" />
                <h2>Features</h2>
                <asp:PlaceHolder ID="ph_checkboxes_features" runat="server" />
                <asp:Button ID="btn_range_search" runat="server" Text="Search" />
                <asp:PlaceHolder ID="ph_no_criteria_selected" runat="server"><p id="no_criteria">Please tick at least one finish type or feature.</p></asp:PlaceHolder>
            </asp:PlaceHolder>
            <asp:PlaceHolder ID="ph_search_results" runat="server">
                <asp:LinkButton ID="lb_back" runat="server" Text="Back to the search" />
                <asp:Repeater ID="rpt_search_results" runat="server">
                    <ItemTemplate>
                        <h2><asp:HyperLink ID="hyp_range_name" runat="server" /></h2>
                        <asp:Image ID="img_door" runat="server" />
                        <asp:BulletedList ID="bl_matching_feature_names" runat="server" />
                        <asp:HyperLink ID="hyp_go_to_range" runat="server" Text="View this range" />
                    </ItemTemplate>
                </asp:Repeater>
                <asp:PlaceHolder ID="ph_no_results" runat="server"><p id="no_results">No ranges match your search.</p></asp:PlaceHolder>
            </asp:PlaceHolder>
        </ContentTemplate>
    </asp:UpdatePanel>
</asp:Content>
