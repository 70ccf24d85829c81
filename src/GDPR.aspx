<%@ Page Inherits="Sydavia.gdpr" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>GDPR contacts</title></head>
<body>
<form id="form1" runat="server">
  <p>
    <asp:Button ID="btn_view_all" runat="server" Text="View all" />
    <asp:Button ID="btn_reset_test_records" runat="server" Text="Reset test records" />
  </p>
  <p>Key <asp:TextBox ID="tb_view_key" runat="server" /> <asp:Button ID="btn_view_record_by_key" runat="server" Text="View by Key" /></p>
  <p>UID <asp:TextBox ID="tb_view_uid" runat="server" /> <asp:Button ID="btn_view_record_by_uid" runat="server" Text="View by UID" /></p>
  <p>Key <asp:TextBox ID="tb_update_key" runat="server" /> <asp:Button ID="btn_zero_optin_value_by_key" runat="server" Text="Zero OptIn" /></p>
  <p>Key <asp:TextBox ID="tb_update_key_guid" runat="server" /> <asp:Button ID="btn_new_uid_value_by_key" runat="server" Text="New UID" /></p>
  <p><asp:Label ID="lbl_feedback" runat="server" /></p>
  <asp:GridView ID="gv_test" runat="server" />
</form>
</body>
</html>
