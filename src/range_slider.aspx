<%@ Page Inherits="Sydavia.range_slider" AutoEventWireup="false" MasterPageFile="~/main.Master" Title="Range Slider" %>
<asp:Content ContentPlaceHolderID="main_content" runat="server">
    <h1>Range Slider</h1>
</asp:Content>
