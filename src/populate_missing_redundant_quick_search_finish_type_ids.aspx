<%@ Page Inherits="Sydavia.populate_missing_redundant_quick_search_finish_type_ids" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head><title>Populate missing redundant quick search finish type ids</title></head>
<body>
<form id="form1" runat="server">
<asp:Literal ID="lit_last_load_time" runat="server" />
<asp:Button ID="btn_submit" runat="server" Text="Submit" />
<asp:GridView ID="gv_output" runat="server" />
</form>
</body>
</html>
