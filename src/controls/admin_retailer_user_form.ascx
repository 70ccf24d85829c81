<%@ Control Inherits="Sydavia.admin_retailer_user_form" AutoEventWireup="false" %>
<asp:UpdatePanel ID="updatePanel_retailer_user_edit" runat="server">
    <ContentTemplate>
        <asp:Panel ID="pnl_retailer_user_edit" runat="server">
            <asp:HiddenField ID="hf_native_lock_timestamp" runat="server" />
            <asp:Repeater ID="rpt_retailer_users" runat="server">
                <ItemTemplate>
                    <p><asp:Label ID="lbl_retailer_user_full_name" runat="server" />
                        <asp:Label ID="lbl_retailer_user_email" runat="server" />
                        <asp:Button ID="btn_delete_retailer_user" runat="server" Text="Remove" CausesValidation="false" OnClick="btn_delete_retailer_user_Click" />
                        <asp:Label ID="lbl_auto_login_account" runat="server" Text="(auto log-in account)" /></p>
                </ItemTemplate>
                <FooterTemplate>
                    <asp:Label ID="lbl_retailer_user_full_names_empty" runat="server" Text="No users." Visible="false" />
                </FooterTemplate>
            </asp:Repeater>
            <p><asp:Button ID="btn_edit_retailer_user_close" runat="server" Text="Close" CausesValidation="false" /></p>
        </asp:Panel>
        <asp:Panel ID="pnl_confirm_delete_popup" runat="server" Visible="false">
            <p>Remove <asp:Label ID="lbl_confirm_delete_full_name" runat="server" /> (<asp:Label ID="lbl_confirm_delete_email" runat="server" />)?</p>
            <asp:LinkButton ID="lb_confirm_delete_retailer_user" runat="server" Text="Remove" CausesValidation="false" />
            <asp:LinkButton ID="lb_cancel_delete_retailer_user" runat="server" Text="Cancel" CausesValidation="false" />
        </asp:Panel>
    </ContentTemplate>
</asp:UpdatePanel>
