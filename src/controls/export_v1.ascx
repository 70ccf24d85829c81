<%@ Control Inherits="Sydavia.export_v1" AutoEventWireup="false" %>
<asp:UpdatePanel ID="updatePanel_export_v1" runat="server">
    <ContentTemplate>
        <div id="div_export_results" runat="server">
            <asp:Button ID="btn_export" runat="server" Text="Export" CausesValidation="false" />
            <asp:PlaceHolder ID="ph_download_ready" runat="server" Visible="false">
                The export is ready.
                <asp:Button ID="btn_auto_download" runat="server" Text="Download" CausesValidation="false" />
                <asp:Button ID="btn_close_download" runat="server" Text="Close" CausesValidation="false" />
            </asp:PlaceHolder>
        </div>
    </ContentTemplate>
</asp:UpdatePanel>
