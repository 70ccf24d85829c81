<%@ Page AutoEventWireup="false" MasterPageFile="~/main.Master" Title="Our Products" %>
<asp:Content ContentPlaceHolderID="main_content" runat="server">
    <h1>Our Products</h1>
</asp:Content>
