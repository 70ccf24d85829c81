<%@ Control Inherits="Sydavia.user_edit" AutoEventWireup="false" %>
<asp:UpdatePanel ID="updatePanel_user_edit" runat="server">
    <ContentTemplate>
        <asp:Panel ID="pnl_user_edit" runat="server">
            <asp:HiddenField ID="hf_native_lock_timestamp" runat="server" />
            <p><asp:CheckBox ID="cb_edit_user_active" runat="server" Text="Active" /></p>
            <p>First name <asp:TextBox ID="tb_edit_user_first_name" runat="server" />
                <asp:RequiredFieldValidator ID="val_first_name" runat="server" ControlToValidate="tb_edit_user_first_name" ErrorMessage="Please enter a first name" Text="*" ValidationGroup="form_group" /></p>
            <p>Last name <asp:TextBox ID="tb_edit_user_last_name" runat="server" />
                <asp:RequiredFieldValidator ID="val_last_name" runat="server" ControlToValidate="tb_edit_user_last_name" ErrorMessage="Please enter a last name" Text="*" ValidationGroup="form_group" /></p>
            <p>E-mail address <asp:TextBox ID="tb_edit_user_email_address" runat="server" />
                <asp:RequiredFieldValidator ID="val_email" runat="server" ControlToValidate="tb_edit_user_email_address" ErrorMessage="Please enter an e-mail address" Text="*" ValidationGroup="form_group" />
                <asp:RegularExpressionValidator ID="val_regex_email" runat="server" ControlToValidate="tb_edit_user_email_address" ValidationExpression="\w+([-+.']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*" ErrorMessage="Please enter a valid e-mail address" Text="*" ValidationGroup="form_group" />
                <asp:CustomValidator ID="custom_val_email" runat="server" Text="*" ValidationGroup="form_group" /></p>
            <p>User type <asp:ListBox ID="lst_user_types" runat="server" Rows="1" DataValueField="ID" DataTextField="type_name" />
                <asp:RequiredFieldValidator ID="val_user_type" runat="server" ControlToValidate="lst_user_types" InitialValue="0" ErrorMessage="Please choose a user type" Text="*" ValidationGroup="form_group" /></p>
            <p>Retailer <asp:ListBox ID="lst_retailers" runat="server" Rows="1" DataValueField="ID" DataTextField="name" /></p>
            <p>Password <asp:Label ID="lbl_password_state" runat="server" /></p>
            <p>
                <asp:Button ID="btn_edit_user_save" runat="server" Text="Save" ValidationGroup="form_group" />
                <asp:Button ID="btn_edit_user_revert" runat="server" Text="Revert" CausesValidation="false" />
                <asp:Button ID="btn_cancel_add" runat="server" Text="Cancel" CausesValidation="false" />
                <asp:Button ID="btn_edit_user_delete" runat="server" Text="Delete" CausesValidation="false" />
            </p>
        </asp:Panel>
        <div id="div_error_popup" style="visibility:hidden">
            <asp:Panel ID="pnl_form_feedback" runat="server">
                <asp:ValidationSummary ID="validation_summary_popup" runat="server" ValidationGroup="form_group" />
                <asp:LinkButton ID="lb_form_feedback_continue" runat="server" Text="Continue" CausesValidation="false" OnClientClick="document.getElementById('div_error_popup').style.visibility='hidden';return false;" />
            </asp:Panel>
        </div>
        <asp:Panel ID="pnl_confirm_delete_user" runat="server" Visible="false" EnableViewState="false">
            <p>Delete <asp:Label ID="lbl_delete_confirmation_user_name" runat="server" />?</p>
            <asp:LinkButton ID="btn_delete_confirmation_delete_user" runat="server" Text="Delete" CausesValidation="false" />
            <asp:LinkButton ID="btn_delete_confirmation_close" runat="server" Text="Cancel" CausesValidation="false" />
        </asp:Panel>
    </ContentTemplate>
</asp:UpdatePanel>
