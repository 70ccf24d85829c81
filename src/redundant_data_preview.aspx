<%@ Page Inherits="Sydavia.redundant_data_preview" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head><title>Redundant data preview</title></head>
<body>
<form id="form1" runat="server">
<asp:Literal ID="lit_last_load_time" runat="server" />
<asp:Button ID="btn_refresh_list" runat="server" Text="Refresh list" />
<asp:GridView ID="gv_preview" runat="server" />
</form>
</body>
</html>
