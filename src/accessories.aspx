<%@ Page Inherits="Sydavia.accessories" AutoEventWireup="false" MasterPageFile="~/main.Master" Title="Our Accessories" %>
<asp:Content ContentPlaceHolderID="main_content" runat="server">
    <h1>Our Accessories</h1>
    <p>Finish your kitchen with our handles, knobs and storage solutions.</p>
    <ul>
        <li><a href="/OurAccessories/HandlesAndKnobs">Handles and Knobs</a></li>
        <li><a href="/OurAccessories/StorageSolutions">Storage Solutions</a></li>
    </ul>
</asp:Content>
