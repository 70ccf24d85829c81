<%@ Page AutoEventWireup="false" MasterPageFile="~/main.Master" Title="Our 150th Anniversary" %>
<asp:Content ContentPlaceHolderID="main_content" runat="server">
    <h1>Our 150th Anniversary</h1>
</asp:Content>
