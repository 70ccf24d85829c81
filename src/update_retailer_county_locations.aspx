<%@ Page Inherits="Sydavia.update_retailer_county_locations" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head><title>Update retailer county locations</title></head>
<body>
<form id="form1" runat="server">
<asp:Button ID="btn_update" runat="server" Text="Update" />
<asp:Literal ID="lit_feedback" runat="server" />
</form>
</body>
</html>
