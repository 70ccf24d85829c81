<%@ Page Inherits="Sydavia.import_documents" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head><title>Import documents</title></head>
<body>
<form id="form1" runat="server">
<asp:Button ID="btn_populate_documents_with_literature" runat="server" Text="Populate documents with literature" />
<asp:Label ID="lbl_feedback" runat="server" />
</form>
</body>
</html>
