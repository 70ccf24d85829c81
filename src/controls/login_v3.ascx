<%@ Control Inherits="Sydavia.login_v3" AutoEventWireup="false" %>
<asp:UpdatePanel ID="updatePanel_login" runat="server">
    <ContentTemplate>
        <asp:Panel ID="pnl_login" runat="server">
            <asp:Panel ID="pnl_login_container_fullscreen" runat="server">
                <asp:Panel ID="pnl_loggedout_fullscreen" runat="server" DefaultButton="btn_login">
                    <h1>Sign in</h1>
                    <asp:Label ID="lbl_login_feedback" runat="server" Visible="false" />
                    <p>E-mail <asp:TextBox ID="tb_email" runat="server" /></p>
                    <p>Password <asp:TextBox ID="tb_password" runat="server" TextMode="Password" /></p>
                    <p><asp:CheckBox ID="cb_remember_me_login" runat="server" Text="Remember me" /></p>
                    <asp:Button ID="btn_login" runat="server" Text="Sign in" />
                    <asp:LinkButton ID="lb_open_view_mode_reset_password" runat="server" Text="Forgotten your password?" />
                </asp:Panel>
            </asp:Panel>
        </asp:Panel>
        <asp:Panel ID="pnl_activate_account" runat="server">
            <asp:Panel ID="Panel1" runat="server">
                <asp:Panel ID="Panel2" runat="server">
                    <h1>Activate your account</h1>
                    <asp:Panel ID="pnl_account_not_found" runat="server">
                        <p>This activation link is not valid.</p>
                    </asp:Panel>
                    <asp:Panel ID="pnl_create_password_form" runat="server" DefaultButton="btn_submit_activation">
                        <asp:ValidationSummary ID="val_summary" runat="server" />
                        <p>Password <asp:TextBox ID="tb_activate_password" runat="server" TextMode="Password" />
                            <asp:RequiredFieldValidator ID="val_password" runat="server" ControlToValidate="tb_activate_password" ErrorMessage="Enter a password." Display="None" />
                            <asp:RegularExpressionValidator ID="val_regex_activate_password" runat="server" ControlToValidate="tb_activate_password" ValidationExpression=".{8,}" ErrorMessage="The password must have at least 8 characters." Display="None" /></p>
                        <p>Repeat password <asp:TextBox ID="tb_activate_repeat_password" runat="server" TextMode="Password" />
                            <asp:RequiredFieldValidator ID="val_repeat_password" runat="server" ControlToValidate="tb_activate_repeat_password" ErrorMessage="Repeat the password." Display="None" />
                            <asp:CompareValidator ID="compare_activate_password" runat="server" ControlToValidate="tb_activate_repeat_password" ControlToCompare="tb_activate_password" ErrorMessage="The passwords do not match." Display="None" /></p>
                        <asp:Button ID="btn_submit_activation" runat="server" Text="Activate" />
                    </asp:Panel>
                </asp:Panel>
            </asp:Panel>
        </asp:Panel>
        <asp:Panel ID="pnl_request_password_reset" runat="server">
            <asp:Panel ID="Panel3" runat="server">
                <asp:Panel ID="Panel5" runat="server" DefaultButton="btn_reminder">
                    <h1>Reset your password</h1>
                    <asp:Label ID="lbl_reminder_feedback" runat="server" Visible="false" />
                    <p>E-mail <asp:TextBox ID="tb_reminder_email_address" runat="server" /></p>
                    <asp:Button ID="btn_reminder" runat="server" Text="Send reset e-mail" />
                    <asp:Button ID="btn_cancel_reset_password" runat="server" Text="Cancel" CausesValidation="false" />
                </asp:Panel>
            </asp:Panel>
        </asp:Panel>
        <asp:Panel ID="pnl_reset_password" runat="server">
            <asp:Panel ID="Panel4" runat="server">
                <asp:Panel ID="Panel6" runat="server">
                    <h1>Choose a new password</h1>
                    <asp:Panel ID="pnl_reset_token_not_found" runat="server">
                        <p>This reset link is not valid.</p>
                        <asp:Button ID="btn_request_new_reset" runat="server" Text="Request a new reset e-mail" CausesValidation="false" />
                    </asp:Panel>
                    <asp:Panel ID="pnl_reset_password_form" runat="server" DefaultButton="btn_submit_new_password">
                        <asp:ValidationSummary ID="validation_summary_reset_password" runat="server" />
                        <p>New password <asp:TextBox ID="tb_new_password" runat="server" TextMode="Password" />
                            <asp:RequiredFieldValidator ID="val_new_password" runat="server" ControlToValidate="tb_new_password" ErrorMessage="Enter a password." Display="None" />
                            <asp:RegularExpressionValidator ID="val_regex_reset_password" runat="server" ControlToValidate="tb_new_password" ValidationExpression=".{8,}" ErrorMessage="The password must have at least 8 characters." Display="None" /></p>
                        <p>Repeat new password <asp:TextBox ID="tb_repeat_new_password" runat="server" TextMode="Password" />
                            <asp:RequiredFieldValidator ID="val_repeat_new_password" runat="server" ControlToValidate="tb_repeat_new_password" ErrorMessage="Repeat the password." Display="None" />
                            <asp:CompareValidator ID="val_passwords" runat="server" ControlToValidate="tb_repeat_new_password" ControlToCompare="tb_new_password" ErrorMessage="The passwords do not match." Display="None" /></p>
                        <asp:Button ID="btn_submit_new_password" runat="server" Text="Reset password" />
                    </asp:Panel>
                    <asp:Panel ID="pnl_account_reset" runat="server">
                        <asp:HyperLink ID="hyp_login" runat="server" NavigateUrl="~/login/" Text="Sign in" />
                    </asp:Panel>
                </asp:Panel>
            </asp:Panel>
        </asp:Panel>
        <asp:Panel ID="pnl_logged_in" runat="server">
            <asp:Panel ID="pnl_login_container_banner" runat="server">
                <asp:Panel ID="pnl_loggedin_banner" runat="server">
                    Signed in as <asp:Label ID="lbl_first_name" runat="server" />
                    <asp:Button ID="btn_logout" runat="server" Text="Sign out" CausesValidation="false" />
                </asp:Panel>
            </asp:Panel>
            <div id="div_session_expire_prompt" style="visibility:hidden">
                <p>You have been idle for a while and will be signed out.</p>
                <asp:Button ID="btn_popup_prompt_logout" runat="server" Text="Sign out" CausesValidation="false" />
                <asp:Button ID="btn_popup_prompt_stay_logged_in" runat="server" Text="Stay signed in" CausesValidation="false" />
                <asp:Button ID="btn_popup_prompt_hidden_logout" runat="server" ClientIDMode="Static" style="display:none" CausesValidation="false" />
            </div>
        </asp:Panel>
        <asp:Panel ID="pnl_account_under_reset" runat="server">
            <asp:Panel ID="Panel8" runat="server">
                <p>A password reset has been requested for this account. Use the link in the e-mail we sent you to choose a new password.</p>
            </asp:Panel>
        </asp:Panel>
    </ContentTemplate>
</asp:UpdatePanel>
