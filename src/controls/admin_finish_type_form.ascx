<%@ Control Inherits="Sydavia.admin_finish_type_form" AutoEventWireup="false" %>
<asp:UpdatePanel ID="updatePanel_collection_edit" runat="server">
    <ContentTemplate>
        <asp:Panel ID="pnl_finish_type_edit" runat="server">
            <asp:HiddenField ID="hf_native_lock_timestamp" runat="server" />
            <p><asp:CheckBox ID="cb_edit_finish_type_active" runat="server" Text="Active" />
                <asp:CheckBox ID="cb_edit_finish_type_public_item" runat="server" Text="Public" /></p>
            <p>Name <asp:TextBox ID="tb_edit_finish_type_name" runat="server" />
                <asp:RequiredFieldValidator ID="val_finish_type_name" runat="server" ControlToValidate="tb_edit_finish_type_name" ErrorMessage="Please enter a finish type name" Text="*" ValidationGroup="form_group" />
                <asp:CustomValidator ID="custom_val_finish_type_name" runat="server" Text="*" ValidationGroup="form_group" /></p>
            <p>Description <asp:TextBox ID="tb_edit_finish_type_description" runat="server" TextMode="MultiLine" /></p>
            <p>SEO phrase <asp:TextBox ID="tb_edit_finish_type_SEO_phrase" runat="server" /></p>
            <p><asp:CheckBox ID="cb_edit_finish_type_include_in_name" runat="server" Text="Include in the finish name" />
                <asp:CheckBox ID="cb_edit_finish_type_display_on_site" runat="server" Text="Show on the site" /></p>
            <p>
                <asp:Button ID="btn_edit_finish_type_close" runat="server" Text="Close" ValidationGroup="form_group" />
                <asp:Button ID="btn_edit_finish_type_revert" runat="server" Text="Revert" CausesValidation="false" />
                <asp:Button ID="btn_cancel_add" runat="server" Text="Cancel" CausesValidation="false" />
                <asp:Button ID="btn_edit_finish_type_delete" runat="server" Text="Delete" CausesValidation="false" Visible="false" />
                <asp:Button ID="btn_discontinue_finish_type" runat="server" Text="Discontinue" CausesValidation="false" />
            </p>
        </asp:Panel>
        <div id="div_error_popup" style="visibility:hidden">
            <asp:Panel ID="pnl_form_feedback" runat="server">
                <asp:ValidationSummary ID="validation_summary_popup" runat="server" ValidationGroup="form_group" />
                <asp:LinkButton ID="lb_form_feedback_continue" runat="server" Text="Continue" CausesValidation="false" OnClientClick="document.getElementById('div_error_popup').style.visibility='hidden';return false;" />
            </asp:Panel>
        </div>
        <asp:Panel ID="pnl_discontinue_finish_type_confirmation" runat="server" Visible="false">
            <p>Discontinue <asp:Label ID="lbl_preview_discontinue_finish_type_name" runat="server" />? It moves to the archive.</p>
            <asp:Button ID="btn_confirm_discontinue" runat="server" Text="Discontinue" CausesValidation="false" />
            <asp:Button ID="btn_cancel_discontinue" runat="server" Text="Cancel" CausesValidation="false" />
        </asp:Panel>
    </ContentTemplate>
</asp:UpdatePanel>
