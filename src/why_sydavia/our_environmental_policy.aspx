<%@ Page AutoEventWireup="false" MasterPageFile="~/main.Master" Title="Our Environmental Policy" %>
<asp:Content ContentPlaceHolderID="main_content" runat="server">
    <h1>Our Environmental Policy</h1>
</asp:Content>
