<%@ Page Inherits="Sydavia.set_oblavik_retailers" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head><title>Set Oblavik retailers</title></head>
<body>
<form id="form1" runat="server">
<asp:Button ID="btn_action" runat="server" Text="Set Oblavik retailers" />
<asp:Button ID="btn_list" runat="server" Text="List non and multiple matches" />
<asp:Label ID="lbl_feedback" runat="server" />
<asp:GridView ID="gv_test" runat="server" />
</form>
</body>
</html>
