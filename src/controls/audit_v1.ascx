<%@ Control Inherits="Sydavia.audit_v1" AutoEventWireup="false" %>
<asp:UpdatePanel ID="updatePanel_list_v2" runat="server">
    <ContentTemplate></ContentTemplate>
</asp:UpdatePanel>
