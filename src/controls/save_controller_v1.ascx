<%@ Control Inherits="Sydavia.save_controller_v1" AutoEventWireup="false" %>
<asp:UpdatePanel ID="updatePanel_save_controller_v1" runat="server">
    <ContentTemplate></ContentTemplate>
</asp:UpdatePanel>
