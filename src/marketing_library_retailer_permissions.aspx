<%@ Page Inherits="Sydavia.marketing_library_retailer_permissions" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head><title>Marketing library retailer permissions</title></head>
<body>
<form id="form1" runat="server">
<asp:Button ID="btn_set_permission_defaults" runat="server" Text="Set permission defaults" />
<asp:PlaceHolder ID="ph_permissions_set_complete" runat="server"><p>Permissions set.</p></asp:PlaceHolder>
</form>
</body>
</html>
