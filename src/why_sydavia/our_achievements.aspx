<%@ Page AutoEventWireup="false" MasterPageFile="~/main.Master" Title="Our Achievements" %>
<asp:Content ContentPlaceHolderID="main_content" runat="server">
    <h1>Our Achievements</h1>
</asp:Content>
