<%@ Page Inherits="Sydavia.request_sample_door" AutoEventWireup="false" MasterPageFile="~/main.Master" Title="Request sample doors" %>
<asp:Content ContentPlaceHolderID="main_content" runat="server">
    <h1>Request sample doors</h1>
    <asp:UpdatePanel ID="up_brochure_form" runat="server">
        <ContentTemplate>
            <asp:Panel ID="pnl_form" runat="server">
                <asp:PlaceHolder ID="ph_no_samples_available" runat="server"><p>No sample doors are available at the moment.</p></asp:PlaceHolder>
                <asp:PlaceHolder ID="ph_registration_form" runat="server">
                    <asp:PlaceHolder ID="ph_sample_ranges_and_products" runat="server" />
                    <p>Company name <asp:TextBox ID="tb_company_name" runat="server" />
                    <asp:RequiredFieldValidator ID="val_company" runat="server" ControlToValidate="tb_company_name" ErrorMessage="Please enter your company name." Text="*" ValidationGroup="form_group" /></p>
                    <p>Account number <asp:TextBox ID="tb_account_number" runat="server" />
                    <asp:RequiredFieldValidator ID="val_account_number" runat="server" ControlToValidate="tb_account_number" ErrorMessage="Please enter your account number." Text="*" ValidationGroup="form_group" /></p>
                    <p>Contact name <asp:TextBox ID="tb_contact_name" runat="server" />
                    <asp:RequiredFieldValidator ID="val_contact_name" runat="server" ControlToValidate="tb_contact_name" ErrorMessage="Please enter a contact name." Text="*" ValidationGroup="form_group" /></p>
                    <p>E-mail address <asp:TextBox ID="tb_email_address" runat="server" />
                    <asp:RequiredFieldValidator ID="val_required_email_address" runat="server" ControlToValidate="tb_email_address" ErrorMessage="Please enter your e-mail address." Text="*" ValidationGroup="form_group" />
                    <asp:RegularExpressionValidator ID="val_regex_email" runat="server" ControlToValidate="tb_email_address" ValidationExpression="\w+([-+.']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*" ErrorMessage="Please enter a valid e-mail address." Text="*" ValidationGroup="form_group" /></p>
                    <p>Telephone <asp:TextBox ID="tb_telephone" runat="server" />
                    <asp:RequiredFieldValidator ID="val_elephone" runat="server" ControlToValidate="tb_telephone" ErrorMessage="Please enter your telephone number." Text="*" ValidationGroup="form_group" /></p>
                    <asp:Button ID="btn_submit" runat="server" Text="Send" ValidationGroup="form_group" />
                </asp:PlaceHolder>
                <asp:PlaceHolder ID="ph_registration_form_confirmation" runat="server"><p>Thank you, your sample door request has been sent.</p></asp:PlaceHolder>
            </asp:Panel>
            <div id="div_error_popup" style="visibility:hidden">
                <asp:Panel ID="pnl_form_feedback" runat="server">
                    <asp:ValidationSummary ID="validation_summary_popup" runat="server" ValidationGroup="form_group" />
                    <asp:LinkButton ID="lb_form_feedback_continue" runat="server" CausesValidation="false" Text="Continue" OnClientClick="document.getElementById('div_error_popup').style.visibility='hidden'; return false;" />
                </asp:Panel>
            </div>
        </ContentTemplate>
    </asp:UpdatePanel>
</asp:Content>
