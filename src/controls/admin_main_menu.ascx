<%@ Control Inherits="Sydavia.admin_main_menu" AutoEventWireup="false" %>
<div id="div_menu" runat="server">
    <asp:Label ID="lbl_admin_user_name" runat="server" />
    <asp:HyperLink ID="hyp_retailers" runat="server" NavigateUrl="~/admin/retailers.aspx" Text="Retailers" />
    <asp:HyperLink ID="hyp_users" runat="server" NavigateUrl="~/admin/people.aspx" Text="Users" />
    <asp:HyperLink ID="hyp_logout" runat="server" NavigateUrl="~/login/" Text="Log out" />
</div>
