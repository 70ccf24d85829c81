<%@ Page Inherits="Sydavia.sydavia_event_registration" AutoEventWireup="false" MasterPageFile="~/main.Master" Title="Event registration" %>
<asp:Content ContentPlaceHolderID="main_content" runat="server">
    <asp:UpdatePanel ID="up_event_registration" runat="server">
        <ContentTemplate>
            <asp:PlaceHolder ID="ph_event_heading" runat="server">
                <h1><asp:Literal ID="lit_event_title" runat="server" /></h1>
                <p><asp:Literal ID="lit_event_duration" runat="server" /></p>
            </asp:PlaceHolder>
            <asp:PlaceHolder ID="ph_registration_form" runat="server">
                <p>Company name <asp:TextBox ID="tb_register_company_name" runat="server" /></p>
                <p>Account number <asp:TextBox ID="tb_register_account_number" runat="server" /></p>
                <p>Primary contact name <asp:TextBox ID="tb_register_primary_contact_name" runat="server" /></p>
                <p>E-mail address <asp:TextBox ID="tb_register_email_address" runat="server" /></p>
                <p><asp:CheckBox ID="cb_register_confirm_t_c" runat="server" Text="I accept the terms and conditions below" /></p>
                <asp:Button ID="btn_submit" runat="server" Text="Register" />
            </asp:PlaceHolder>
            <asp:PlaceHolder ID="ph_registration_confirmation" runat="server">
                <p>Thank you for registering.</p>
                <p>Company: <asp:Literal ID="lit_confirmation_company_name" runat="server" /></p>
                <p>Account number: <asp:Literal ID="lit_confirmation_account_number" runat="server" /></p>
                <p>Primary contact: <asp:Literal ID="lit_confirmation_primary_contact_name" runat="server" /></p>
                <p>E-mail address: <asp:Literal ID="lit_confirmation_email_address" runat="server" /></p>
            </asp:PlaceHolder>
            <asp:PlaceHolder ID="ph_registration_not_yet_open" runat="server"><p>Registration opens on <asp:Literal ID="lit_registration_opens_date" runat="server" />.</p></asp:PlaceHolder>
            <asp:PlaceHolder ID="ph_registration_now_closed" runat="server"><p>Registration for this event is now closed.</p></asp:PlaceHolder>
            <asp:PlaceHolder ID="ph_invalid_request" runat="server"><p>This event could not be found.</p></asp:PlaceHolder>
            <asp:PlaceHolder ID="ph_t_and_c" runat="server"><h2>Terms and conditions</h2><asp:Literal ID="lit_t_and_c_content" runat="server" /></asp:PlaceHolder>
        </ContentTemplate>
    </asp:UpdatePanel>
</asp:Content>
