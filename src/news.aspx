<%@ Page Inherits="Sydavia.news2" AutoEventWireup="false" MasterPageFile="~/main.Master" Title="News" %>
<asp:Content ContentPlaceHolderID="main_content" runat="server">
    <h1>News</h1>
    <asp:Repeater ID="rpt_news_squares" runat="server">
        <ItemTemplate>
            <div id="div_news_image_container" runat="server" class="news_square">
                <asp:Label ID="lbl_headline" runat="server" />
            </div>
        </ItemTemplate>
    </asp:Repeater>
</asp:Content>
