<%@ Page AutoEventWireup="false" MasterPageFile="~/main.Master" Title="The Detail 3" %>
<asp:Content ContentPlaceHolderID="main_content" runat="server">
    <h1>The Detail 3</h1>
    <p><a href="/the-detail/4">The Detail 4</a></p>
</asp:Content>
