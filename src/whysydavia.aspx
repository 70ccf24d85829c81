<%@ Page AutoEventWireup="false" MasterPageFile="~/main.Master" Title="Why Sydavia" %>
<asp:Content ContentPlaceHolderID="main_content" runat="server">
    <h1>Why Sydavia</h1>
    <ul>
        <li><a href="/WhySydavia/Our150thAnniversary">Our 150th Anniversary</a></li>
        <li><a href="/WhySydavia/OurHeritage">Our Heritage</a></li>
        <li><a href="/WhySydavia/OurExpertise">Our Expertise</a></li>
        <li><a href="/WhySydavia/OurProducts">Our Products</a></li>
        <li><a href="/WhySydavia/OurAchievements">Our Achievements</a></li>
        <li><a href="/WhySydavia/OurQuality">Our Quality</a></li>
        <li><a href="/WhySydavia/OurRetailers">Our Retailers</a></li>
        <li><a href="/WhySydavia/OurEnvironmentalPolicy">Our Environmental Policy</a></li>
    </ul>
</asp:Content>
