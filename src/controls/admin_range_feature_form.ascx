<%@ Control Inherits="Sydavia.admin_range_feature_form" AutoEventWireup="false" %>
<asp:UpdatePanel ID="updatePanel_product_edit" runat="server">
    <ContentTemplate>
        <asp:Panel ID="pnl_range_feature_edit" runat="server">
            <asp:HiddenField ID="hf_native_lock_timestamp" runat="server" />
            <p>Feature <asp:ListBox ID="lst_features" runat="server" Rows="1" />
                <asp:RequiredFieldValidator ID="val_feature" runat="server" ControlToValidate="lst_features" InitialValue="0" ErrorMessage="Please choose a feature" Text="*" ValidationGroup="form_group" />
                <asp:Button ID="btn_edit_range_feature_add" runat="server" Text="Add" ValidationGroup="form_group" /></p>
            <asp:Repeater ID="rpt_range_features" runat="server">
                <ItemTemplate>
                    <p><asp:Label ID="lbl_feature_name" runat="server" />
                        <asp:Button ID="btn_delete_feature" runat="server" Text="Remove" CausesValidation="false" OnClick="btn_delete_feature_Click" /></p>
                </ItemTemplate>
                <FooterTemplate>
                    <asp:Label ID="lbl_features_empty" runat="server" Visible="false" Text="This range has no features." />
                </FooterTemplate>
            </asp:Repeater>
            <p><asp:Button ID="btn_edit_range_feature_close" runat="server" Text="Close" CausesValidation="false" /></p>
        </asp:Panel>
        <div id="div_error_popup" style="visibility:hidden">
            <asp:Panel ID="pnl_form_feedback" runat="server">
                <asp:ValidationSummary ID="validation_summary_popup" runat="server" ValidationGroup="form_group" />
                <asp:LinkButton ID="lb_form_feedback_continue" runat="server" Text="Continue" CausesValidation="false" OnClientClick="document.getElementById('div_error_popup').style.visibility='hidden';return false;" />
            </asp:Panel>
        </div>
    </ContentTemplate>
</asp:UpdatePanel>
