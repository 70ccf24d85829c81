<%@ Page AutoEventWireup="false" MasterPageFile="~/main.Master" Title="The Detail 4" %>
<asp:Content ContentPlaceHolderID="main_content" runat="server">
    <h1>The Detail 4</h1>
    <p><a href="/the-detail/5">The Detail 5</a></p>
</asp:Content>
