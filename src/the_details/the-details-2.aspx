<%@ Page AutoEventWireup="false" MasterPageFile="~/main.Master" Title="The Detail 2" %>
<asp:Content ContentPlaceHolderID="main_content" runat="server">
    <h1>The Detail 2</h1>
    <p><a href="/the-detail/3">The Detail 3</a></p>
</asp:Content>
