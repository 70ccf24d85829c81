<%@ Page Inherits="Sydavia.refresh_product_image_shortcuts" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head><title>Refresh product image shortcuts</title></head>
<body>
<form id="form1" runat="server">
<asp:Literal ID="lit_last_load_time" runat="server" />
<asp:Button ID="btn_submit" runat="server" Text="Submit" />
<asp:GridView ID="gv_output" runat="server" />
</form>
</body>
</html>
