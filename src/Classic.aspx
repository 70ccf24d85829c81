<%@ Page Inherits="Sydavia.classic" AutoEventWireup="false" MasterPageFile="~/main.Master" Title="Classic Kitchens" %>
<asp:Content ContentPlaceHolderID="main_content" runat="server">
    <h1>Classic Kitchens</h1>
</asp:Content>
