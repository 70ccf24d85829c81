<%@ Page Inherits="Sydavia.online_account_request" AutoEventWireup="false" MasterPageFile="~/main.Master" Title="Online account request" %>
<asp:Content ContentPlaceHolderID="main_content" runat="server">
    <h1>Request an online account</h1>
    <asp:UpdatePanel ID="up_online_account_request" runat="server">
        <ContentTemplate>
            <asp:PlaceHolder ID="ph_online_request_form" runat="server">
                <asp:Label ID="lbl_email_send_error_message" runat="server" Text="We cannot submit your request at this time." />
                <p>Company name <asp:TextBox ID="tb_company_name" runat="server" />
                <asp:RequiredFieldValidator ID="val_company_name" runat="server" ControlToValidate="tb_company_name" ErrorMessage="Please enter your company name." Text="*" /></p>
                <p>Account number <asp:TextBox ID="tb_account_number" runat="server" />
                <asp:RequiredFieldValidator ID="val_account_number" runat="server" ControlToValidate="tb_account_number" ErrorMessage="Please enter your account number." Text="*" /></p>
                <p>Contact name <asp:TextBox ID="tb_contact_name" runat="server" />
                <asp:RequiredFieldValidator ID="val_contact_name" runat="server" ControlToValidate="tb_contact_name" ErrorMessage="Please enter a contact name." Text="*" /></p>
                <p>E-mail address <asp:TextBox ID="tb_email" runat="server" />
                <asp:RequiredFieldValidator ID="val_email" runat="server" ControlToValidate="tb_email" ErrorMessage="Please enter your e-mail address." Text="*" />
                <asp:RegularExpressionValidator ID="val_regex_email" runat="server" ControlToValidate="tb_email" ValidationExpression="\w+([-+.']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*" ErrorMessage="Please enter a valid e-mail address." Text="*" /></p>
                <p>Telephone <asp:TextBox ID="tb_telephone" runat="server" />
                <asp:RequiredFieldValidator ID="val_telephone" runat="server" ControlToValidate="tb_telephone" ErrorMessage="Please enter your telephone number." Text="*" /></p>
                <asp:Button ID="btn_submit" runat="server" Text="Send" />
            </asp:PlaceHolder>
            <asp:PlaceHolder ID="ph_confirmation" runat="server"><p>Thank you, your request has been sent.</p></asp:PlaceHolder>
            <div id="div_error_popup" style="visibility:hidden"></div>
        </ContentTemplate>
    </asp:UpdatePanel>
</asp:Content>
