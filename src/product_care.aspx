<%@ Page Inherits="Sydavia.product_care" AutoEventWireup="false" MasterPageFile="~/main.Master" Title="Product Care" %>
<asp:Content ContentPlaceHolderID="main_content" runat="server">
    <h1>Product Care</h1>
</asp:Content>
