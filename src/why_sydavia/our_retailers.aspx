<%@ Page AutoEventWireup="false" MasterPageFile="~/main.Master" Title="Our Retailers" %>
<asp:Content ContentPlaceHolderID="main_content" runat="server">
    <h1>Our Retailers</h1>
</asp:Content>
