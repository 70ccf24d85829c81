<%@ Page Inherits="Sydavia.yourkitchens" AutoEventWireup="false" MasterPageFile="~/main.Master" Title="Your Kitchens" %>
<asp:Content ContentPlaceHolderID="main_content" runat="server">
    <h1>Your Kitchens</h1>
    <asp:PlaceHolder ID="ph_competitions" runat="server">
        <div id="div_winner_image_container" runat="server">
            <asp:Label ID="lbl_winner_season" runat="server" />
            <asp:Label ID="lbl_winner_year" runat="server" />
            <asp:Label ID="lbl_winner_title" runat="server" />
        </div>
    </asp:PlaceHolder>
    <asp:Repeater ID="rpt_project_squares" runat="server">
        <ItemTemplate>
            <div id="div_project_image_container" runat="server" class="project_square">
                <asp:Label ID="lbl_project_title" runat="server" />
            </div>
        </ItemTemplate>
    </asp:Repeater>
</asp:Content>
