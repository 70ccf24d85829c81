<%@ Page Inherits="Sydavia.retailer_update_details" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Update your details</title></head>
<body>
<form id="form1" runat="server">
  <asp:ScriptManager ID="sm_1" runat="server" />
  <asp:UpdatePanel ID="up_update_retailer_details" runat="server">
    <ContentTemplate>
      <asp:Panel ID="pnl_invalid_request" runat="server" Visible="false">
        <p>This link is not valid or has already been used.</p>
      </asp:Panel>
      <asp:Panel ID="pnl_update_details_form" runat="server" Visible="false">
        <h1>Update your details</h1>
        <p>Company name <asp:TextBox ID="tb_edit_retailer_name" runat="server" />
          <asp:RequiredFieldValidator ID="val_retailer_name" runat="server" ControlToValidate="tb_edit_retailer_name" ErrorMessage="Please enter your company name." Text="*" />
          <asp:CustomValidator ID="custom_val_retailer_name" runat="server" ControlToValidate="tb_edit_retailer_name" Text="*" /></p>
        <p>Trading name <asp:TextBox ID="tb_edit_retailer_trading_name" runat="server" /></p>
        <p>Address <asp:TextBox ID="tb_edit_retailer_address_1" runat="server" /><br />
          <asp:TextBox ID="tb_edit_retailer_address_2" runat="server" /><br />
          <asp:TextBox ID="tb_edit_retailer_address_3" runat="server" /><br />
          <asp:TextBox ID="tb_edit_retailer_address_4" runat="server" /></p>
        <p>Postcode <asp:TextBox ID="tb_edit_retailer_postcode" runat="server" /></p>
        <p>Country <asp:TextBox ID="tb_edit_retailer_country" runat="server" /></p>
        <p>E-mail <asp:TextBox ID="tb_edit_retailer_email" runat="server" />
          <asp:RegularExpressionValidator ID="val_regex_email" runat="server" ControlToValidate="tb_edit_retailer_email" ValidationExpression="\w+([-+.']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*" ErrorMessage="Please enter a valid e-mail address." Text="*" /></p>
        <p>Telephone <asp:TextBox ID="tb_edit_retailer_telephone" runat="server" /></p>
        <p>Opening hours<br />
          Monday <asp:TextBox ID="tb_edit_retailer_hours_Mon" runat="server" /><br />
          Tuesday <asp:TextBox ID="tb_edit_retailer_hours_Tue" runat="server" /><br />
          Wednesday <asp:TextBox ID="tb_edit_retailer_hours_Wed" runat="server" /><br />
          Thursday <asp:TextBox ID="tb_edit_retailer_hours_Thur" runat="server" /><br />
          Friday <asp:TextBox ID="tb_edit_retailer_hours_Fri" runat="server" /><br />
          Saturday <asp:TextBox ID="tb_edit_retailer_hours_Sat" runat="server" /><br />
          Sunday <asp:TextBox ID="tb_edit_retailer_hours_Sun" runat="server" /></p>
        <p>Description<br /><asp:TextBox ID="tb_edit_retailer_description" runat="server" TextMode="MultiLine" /></p>
        <asp:Button ID="btn_submit_details" runat="server" Text="Submit details" />
      </asp:Panel>
      <asp:Panel ID="pnl_form_feedback" runat="server">
        <asp:ValidationSummary ID="validation_summary_popup" runat="server" />
        <asp:LinkButton ID="lb_form_feedback_continue" runat="server" CausesValidation="false" Text="Continue" OnClientClick="document.getElementById('validation_summary_popup').style.display='none'; return false;" />
      </asp:Panel>
      <asp:Panel ID="pnl_update_details_confirmation" runat="server" Visible="false">
        <p>Thank you. Your details have been sent to us for review.</p>
      </asp:Panel>
    </ContentTemplate>
  </asp:UpdatePanel>
</form>
</body>
</html>
