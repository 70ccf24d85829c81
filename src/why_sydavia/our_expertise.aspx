<%@ Page AutoEventWireup="false" MasterPageFile="~/main.Master" Title="Our Expertise" %>
<asp:Content ContentPlaceHolderID="main_content" runat="server">
    <h1>Our Expertise</h1>
</asp:Content>
