<%@ Page AutoEventWireup="false" MasterPageFile="~/main.Master" Title="The Detail 6" %>
<asp:Content ContentPlaceHolderID="main_content" runat="server">
    <h1>The Detail 6</h1>
</asp:Content>
