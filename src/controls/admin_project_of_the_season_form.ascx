<%@ Control Inherits="Sydavia.admin_project_of_the_season_form" AutoEventWireup="false" %>
<asp:UpdatePanel ID="updatePanel_edit" runat="server">
    <ContentTemplate>
        <asp:Panel ID="pnl_edit" runat="server">
            <asp:HiddenField ID="hf_native_lock_timestamp" runat="server" />
            <asp:PlaceHolder ID="ph_edit_redundant_record" runat="server" Visible="false"><p>This season is archived.</p></asp:PlaceHolder>
            <p><asp:CheckBox ID="cb_edit_active" runat="server" Text="Active" /></p>
            <p>Project type <asp:ListBox ID="lst_project_types" runat="server" Rows="1" />
                <asp:RequiredFieldValidator ID="val_project_type" runat="server" ControlToValidate="lst_project_types" InitialValue="0" ErrorMessage="Please choose a project type" Text="*" ValidationGroup="form_group" /></p>
            <p>Season <asp:ListBox ID="lst_season" runat="server" Rows="1" />
                <asp:RequiredFieldValidator ID="val_season" runat="server" ControlToValidate="lst_season" InitialValue="0" ErrorMessage="Please choose a season" Text="*" ValidationGroup="form_group" /></p>
            <p>Entry 1 <asp:ListBox ID="lst_entry_1" runat="server" Rows="1" />
                <asp:RequiredFieldValidator ID="val_entry_1" runat="server" ControlToValidate="lst_entry_1" InitialValue="0" ErrorMessage="Please choose entry 1" Text="*" ValidationGroup="form_group" />
                <asp:CustomValidator ID="custom_val_entry_1" runat="server" Text="*" ValidationGroup="form_group" /></p>
            <p>Entry 2 <asp:ListBox ID="lst_entry_2" runat="server" Rows="1" />
                <asp:RequiredFieldValidator ID="val_entry_2" runat="server" ControlToValidate="lst_entry_2" InitialValue="0" ErrorMessage="Please choose entry 2" Text="*" ValidationGroup="form_group" /></p>
            <p>Entry 3 <asp:ListBox ID="lst_entry_3" runat="server" Rows="1" />
                <asp:RequiredFieldValidator ID="val_entry_3" runat="server" ControlToValidate="lst_entry_3" InitialValue="0" ErrorMessage="Please choose entry 3" Text="*" ValidationGroup="form_group" /></p>
            <p>
                <asp:Button ID="btn_edit_save" runat="server" Text="Save" ValidationGroup="form_group" />
                <asp:Button ID="btn_edit_revert" runat="server" Text="Revert" CausesValidation="false" />
                <asp:Button ID="btn_cancel_add" runat="server" Text="Cancel" CausesValidation="false" />
                <asp:Button ID="btn_edit_delete" runat="server" Text="Delete" CausesValidation="false" Visible="false" />
                <asp:Label ID="lbl_voting_started" runat="server" Text="Voting has started, so this season cannot be deleted." Visible="false" />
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
