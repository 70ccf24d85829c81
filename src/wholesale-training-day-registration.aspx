<%@ Page Inherits="Sydavia._default2" AutoEventWireup="false" EnableEventValidation="false" %>
<%-- Mono validates the date radio buttons even when none is posted, so a submit without a date would fail before the handler can refuse it. --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Kitchen Makers training day registration</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:ScriptManager ID="sm_main" runat="server" />
        <h1>Kitchen Makers training day registration</h1>
        <asp:UpdatePanel ID="up_registration" runat="server">
            <ContentTemplate>
                <asp:PlaceHolder ID="ph_validation_feedback" runat="server"><p>Please enter the retailer name, at least one attendee, a contact e-mail address and telephone number, and choose a date.</p></asp:PlaceHolder>
                <asp:PlaceHolder ID="ph_registration_feedback" runat="server"><p>Thank you, your place is booked. A confirmation is on its way.</p></asp:PlaceHolder>
                <asp:PlaceHolder ID="ph_registration_form" runat="server">
                    <asp:PlaceHolder ID="ph_radio_buttons" runat="server" />
                    <p>Retailer name <asp:TextBox ID="tb_retailer_name" runat="server" /></p>
                    <p>Attendees <asp:TextBox ID="tb_attendee_name_1" runat="server" /> <asp:TextBox ID="tb_attendee_name_2" runat="server" /> <asp:TextBox ID="tb_attendee_name_3" runat="server" /></p>
                    <p>Contact e-mail <asp:TextBox ID="tb_contact_email" runat="server" /></p>
                    <p>Contact telephone <asp:TextBox ID="tb_contact_telephone" runat="server" /></p>
                    <asp:Button ID="btn_submit" runat="server" Text="Book" />
                </asp:PlaceHolder>
            </ContentTemplate>
        </asp:UpdatePanel>
    </form>
</body>
</html>
