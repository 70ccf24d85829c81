<%@ Control Inherits="Sydavia.admin_finish_type_finishes_form" AutoEventWireup="false" %>
<asp:UpdatePanel ID="updatePanel_product_edit" runat="server">
    <ContentTemplate>
        <asp:Panel ID="pnl_finish_type_finish_edit" runat="server">
            <asp:HiddenField ID="hf_native_lock_timestamp" runat="server" />
            <asp:Repeater ID="rpt_finishes" runat="server">
                <ItemTemplate>
                    <p><%# Eval("finish_name") %> (<%# Eval("finish_code") %>)</p>
                </ItemTemplate>
            </asp:Repeater>
            <p><asp:Button ID="btn_edit_finish_type_finishes_close" runat="server" Text="Close" CausesValidation="false" /></p>
        </asp:Panel>
    </ContentTemplate>
</asp:UpdatePanel>
