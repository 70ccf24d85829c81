<%@ Page Inherits="Sydavia.default_survey" AutoEventWireup="false" MasterPageFile="~/main.Master" Title="Thank you" %>
<asp:Content ContentPlaceHolderID="main_content" runat="server">
    <h1>Thank you</h1>
    <p>Thank you for your response.</p>
</asp:Content>
