<%@ Page Inherits="Sydavia._default4" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Marketing e-mails</title></head>
<body>
<form id="form1" runat="server">
  <asp:HiddenField ID="hf_rid" runat="server" />
  <asp:Panel ID="pnl_opt_in_content" runat="server" Visible="false">
    <h1>Thank you</h1>
    <p>You have opted in to marketing e-mails from Sydavia.</p>
  </asp:Panel>
  <asp:Panel ID="pnl_opt_out_content" runat="server" Visible="false">
    <h1>You have opted out</h1>
    <p>You will no longer receive marketing e-mails from Sydavia.</p>
    <asp:Button ID="btn_opt_in" runat="server" Text="Opt back in" />
  </asp:Panel>
</form>
</body>
</html>
