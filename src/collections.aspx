<%@ Page Inherits="Sydavia.collections1" AutoEventWireup="false" MasterPageFile="~/main.Master" Title="Our Kitchens" %>
<asp:Content ContentPlaceHolderID="main_content" runat="server">
    <h1>Our Kitchens</h1>
    <asp:HyperLink ID="hyp_go_to_range_search" runat="server" NavigateUrl="~/RangeSearch" Text="Search our ranges" />
    <asp:Repeater ID="rpt_collection_links" runat="server">
        <ItemTemplate>
            <div id="div_collection_image" runat="server"></div>
            <h2><asp:Literal ID="lit_collection_name" runat="server" /></h2>
            <asp:Literal ID="lit_collection_description" runat="server" />
            <asp:PlaceHolder ID="ph_collection_range_links" runat="server">
                <ul>
                    <asp:Repeater ID="rpt_ranges" runat="server" OnItemDataBound="rpt_ranges_ItemDataBound">
                        <ItemTemplate><li><asp:HyperLink ID="hyp_range_image" runat="server" /> <asp:HyperLink ID="hyp_range_name" runat="server" /></li></ItemTemplate>
                    </asp:Repeater>
                </ul>
            </asp:PlaceHolder>
        </ItemTemplate>
    </asp:Repeater>
</asp:Content>
