<%@ Page AutoEventWireup="false" MasterPageFile="~/main.Master" Title="Our Quality" %>
<asp:Content ContentPlaceHolderID="main_content" runat="server">
    <h1>Our Quality</h1>
</asp:Content>
