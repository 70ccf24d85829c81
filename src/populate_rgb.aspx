<%@ Page Inherits="Sydavia.populate_rgb" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head><title>Populate RGB</title></head>
<body>
<form id="form1" runat="server">
<asp:Button ID="btn_populate_finish_rgb_values" runat="server" Text="Populate finish RGB values" />
<asp:Button ID="btn_populate_redundant_finish_rgb_values" runat="server" Text="Populate redundant finish RGB values" />
<asp:Label ID="lbl_feedback" runat="server" />
</form>
</body>
</html>
