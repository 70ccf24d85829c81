<%@ Control Inherits="Sydavia.form_tabs_v1" AutoEventWireup="false" %>
<asp:UpdatePanel ID="updatePanel_list_v2" runat="server">
    <ContentTemplate>
        <asp:BulletedList ID="bl_tabs" runat="server" DisplayMode="LinkButton" CssClass="tabs" />
        <asp:PlaceHolder ID="ph_admin_form_control" runat="server" />
    </ContentTemplate>
</asp:UpdatePanel>
