<%@ Page Inherits="Sydavia.contemporary" AutoEventWireup="false" MasterPageFile="~/main.Master" Title="Contemporary Kitchens" %>
<asp:Content ContentPlaceHolderID="main_content" runat="server">
    <h1>Contemporary Kitchens</h1>
</asp:Content>
