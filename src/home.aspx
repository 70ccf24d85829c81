<%@ Page Inherits="Sydavia.home" AutoEventWireup="false" MasterPageFile="~/main.Master" Title="Sydavia" %>
<asp:Content ContentPlaceHolderID="main_content" runat="server">
    <div id="slider_1" style="height:400px; background-size:cover"></div>
    <p id="title"></p>
    <h2>Your Kitchens</h2>
    <asp:Repeater ID="rpt_home_your_kitchens" runat="server">
        <ItemTemplate><div id="div_yk" runat="server"><asp:Literal ID="lit_yk_title" runat="server" /></div></ItemTemplate>
    </asp:Repeater>
    <h2>News</h2>
    <asp:Repeater ID="rpt_home_news" runat="server">
        <ItemTemplate><div id="div_news" runat="server"><asp:Literal ID="lit_news_title" runat="server" /></div></ItemTemplate>
    </asp:Repeater>
</asp:Content>
