<%@ Control Inherits="Sydavia.admin_library_permission_form" AutoEventWireup="false" %>
<asp:UpdatePanel ID="updatePanel_product_edit" runat="server">
    <ContentTemplate>
        <asp:Panel ID="pnl_library_permission_edit" runat="server">
            <asp:HiddenField ID="hf_native_lock_timestamp" runat="server" />
            <p>Collection <asp:ListBox ID="lst_collections" runat="server" Rows="1" />
                <asp:RequiredFieldValidator ID="val_collection" runat="server" ControlToValidate="lst_collections" InitialValue="0" ErrorMessage="Please choose a collection" Text="*" ValidationGroup="form_group" />
                <asp:Button ID="btn_edit_library_permission_add" runat="server" Text="Add permission" ValidationGroup="form_group" /></p>
            <asp:Repeater ID="rpt_library_permissions" runat="server">
                <ItemTemplate>
                    <p><asp:Label ID="lbl_collection_name" runat="server" />
                        <asp:Button ID="btn_delete_library_permission" runat="server" Text="Remove" CausesValidation="false" OnClick="btn_delete_library_permission_Click" /></p>
                </ItemTemplate>
                <FooterTemplate>
                    <asp:Label ID="lbl_library_permissions_empty" runat="server" Text="No library permissions." Visible="false" />
                </FooterTemplate>
            </asp:Repeater>
            <asp:PlaceHolder ID="ph_generic_user_missing" runat="server">
                <p>This retailer has no auto log-in account. <asp:Button ID="btn_create_generic_user" runat="server" Text="Create it" CausesValidation="false" /></p>
            </asp:PlaceHolder>
            <asp:PlaceHolder ID="ph_generic_user_exists" runat="server">
                <p>This retailer has an auto log-in account.</p>
            </asp:PlaceHolder>
            <p><asp:Button ID="btn_edit_library_permission_close" runat="server" Text="Close" CausesValidation="false" /></p>
        </asp:Panel>
        <div id="div_error_popup" style="visibility:hidden">
            <asp:Panel ID="pnl_form_feedback" runat="server">
                <asp:ValidationSummary ID="validation_summary_popup" runat="server" ValidationGroup="form_group" />
                <asp:LinkButton ID="lb_form_feedback_continue" runat="server" Text="Continue" CausesValidation="false" OnClientClick="document.getElementById('div_error_popup').style.visibility='hidden';return false;" />
            </asp:Panel>
        </div>
    </ContentTemplate>
</asp:UpdatePanel>
