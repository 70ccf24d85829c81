<%@ Page Inherits="Sydavia.handles_and_knobs" AutoEventWireup="false" MasterPageFile="~/main.Master" Title="Handles and Knobs" %>
<asp:Content ContentPlaceHolderID="main_content" runat="server">
    <h1>Handles and Knobs</h1>
</asp:Content>
