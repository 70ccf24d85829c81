<%@ Page Inherits="Sydavia.admin_decline_details_update" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Decline retailer update</title></head>
<body>
<form id="form1" runat="server">
  <asp:ScriptManager ID="sm_1" runat="server" />
  <asp:Panel ID="pnl_invalid_request" runat="server" Visible="false">
    <p>This link is not valid or has already been used.</p>
  </asp:Panel>
  <asp:Panel ID="pnl_update_details_form" runat="server" Visible="false">
    <p>The retailer's update has been declined.</p>
  </asp:Panel>
</form>
</body>
</html>
