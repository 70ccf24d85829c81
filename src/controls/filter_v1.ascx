<%@ Control Inherits="Sydavia.filter_v1" AutoEventWireup="false" %>
<asp:UpdatePanel ID="updatePanel_filter_v1" runat="server">
    <ContentTemplate>
        <asp:ListBox ID="lst_filter" runat="server" Rows="1" AutoPostBack="true" />
    </ContentTemplate>
</asp:UpdatePanel>
