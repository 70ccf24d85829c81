<%@ Page AutoEventWireup="false" MasterPageFile="~/main.Master" Title="The Detail 1" %>
<asp:Content ContentPlaceHolderID="main_content" runat="server">
    <h1>The Detail 1</h1>
    <p><a href="/the-detail/2">The Detail 2</a></p>
</asp:Content>
