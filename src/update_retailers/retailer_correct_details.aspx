<%@ Page Inherits="Sydavia.retailer_correct_details" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Confirm your details</title></head>
<body>
<form id="form1" runat="server">
  <asp:ScriptManager ID="sm_1" runat="server" />
  <asp:Panel ID="pnl_invalid_request" runat="server" Visible="false">
    <p>This link is not valid or has already been used.</p>
  </asp:Panel>
  <asp:Panel ID="pnl_update_details_form" runat="server" Visible="false">
    <p>Thank you for confirming that your details are correct.</p>
  </asp:Panel>
</form>
</body>
</html>
