<%@ Page Inherits="Sydavia.update_auto_login_account_formatting" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head><title>Update auto-login account formatting</title></head>
<body>
<form id="form1" runat="server">
<asp:Label ID="lbl_feedback" runat="server" />
<asp:Button ID="btn_update_accounts" runat="server" Text="Update accounts" />
</form>
</body>
</html>
