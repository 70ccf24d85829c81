<%@ Page AutoEventWireup="false" MasterPageFile="~/main.Master" Title="Our Heritage" %>
<asp:Content ContentPlaceHolderID="main_content" runat="server">
    <h1>Our Heritage</h1>
</asp:Content>
