<%@ Page Inherits="Sydavia.add_missing_redundant_finish_types" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head><title>Add missing redundant finish types</title></head>
<body>
<form id="form1" runat="server">
<asp:Literal ID="lit_last_load_time" runat="server" />
<asp:Button ID="btn_submit" runat="server" Text="Submit" />
<asp:GridView ID="gv_output" runat="server" />
</form>
</body>
</html>
