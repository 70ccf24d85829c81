<%@ Page AutoEventWireup="false" MasterPageFile="~/main.Master" Title="Product Totals" %>
<asp:Content ContentPlaceHolderID="main_content" runat="server">
    <h1>Product Totals</h1>
</asp:Content>
