<%@ Control Inherits="Sydavia.admin_associated_range_form" AutoEventWireup="false" %>
<asp:UpdatePanel ID="updatePanel_associated_range_edit" runat="server">
    <ContentTemplate>
        <asp:Panel ID="pnl_associated_range_edit" runat="server">
            <asp:HiddenField ID="hf_native_lock_timestamp" runat="server" />
            <p><asp:CheckBox ID="cb_edit_associated_range_feature_active" runat="server" Text="Active" /></p>
            <p>Range <asp:ListBox ID="lst_ranges_1" runat="server" Rows="1" AutoPostBack="true" CausesValidation="false" />
                <asp:RequiredFieldValidator ID="val_range_1" runat="server" ControlToValidate="lst_ranges_1" InitialValue="0" ErrorMessage="Please choose the first range" Text="*" ValidationGroup="form_group" /></p>
            <p>goes with <asp:ListBox ID="lst_ranges_2" runat="server" Rows="1" />
                <asp:RequiredFieldValidator ID="val_range_2" runat="server" ControlToValidate="lst_ranges_2" InitialValue="0" ErrorMessage="Please choose the second range" Text="*" ValidationGroup="form_group" /></p>
            <p>
                <asp:Button ID="btn_edit_associated_range_save" runat="server" Text="Save" ValidationGroup="form_group" />
                <asp:Button ID="btn_edit_associated_range_revert" runat="server" Text="Revert" CausesValidation="false" />
                <asp:Button ID="btn_cancel_add" runat="server" Text="Cancel" CausesValidation="false" />
                <asp:Button ID="btn_edit_associated_range_delete" runat="server" Text="Delete" CausesValidation="false" />
            </p>
        </asp:Panel>
        <div id="div_error_popup" style="visibility:hidden">
            <asp:Panel ID="pnl_form_feedback" runat="server">
                <asp:ValidationSummary ID="validation_summary_popup" runat="server" ValidationGroup="form_group" />
                <asp:LinkButton ID="lb_form_feedback_continue" runat="server" Text="Continue" CausesValidation="false" OnClientClick="document.getElementById('div_error_popup').style.visibility='hidden';return false;" />
            </asp:Panel>
        </div>
    </ContentTemplate>
</asp:UpdatePanel>
