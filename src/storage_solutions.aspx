<%@ Page Inherits="Sydavia.storage_solutions" AutoEventWireup="false" MasterPageFile="~/main.Master" Title="Storage Solutions" %>
<asp:Content ContentPlaceHolderID="main_content" runat="server">
    <h1>Storage Solutions</h1>
</asp:Content>
