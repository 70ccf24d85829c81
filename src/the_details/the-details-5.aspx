<%@ Page AutoEventWireup="false" MasterPageFile="~/main.Master" Title="The Detail 5" %>
<asp:Content ContentPlaceHolderID="main_content" runat="server">
    <h1>The Detail 5</h1>
    <p><a href="/the-detail/6">The Detail 6</a></p>
</asp:Content>
