<%@ Page Inherits="Sydavia.import_retailers" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head><title>Import retailers</title></head>
<body>
<form id="form1" runat="server">
<asp:PlaceHolder ID="ph_data_source_preview" runat="server">
    <asp:GridView ID="gv_retailers_source_data_preview" runat="server" />
    <asp:Button ID="btn_import_retailers" runat="server" Text="Import retailers" />
</asp:PlaceHolder>
<asp:PlaceHolder ID="ph_import_complete" runat="server">
    <asp:Literal ID="lit_import_complete_report" runat="server" />
    <asp:GridView ID="gv_import_report" runat="server" />
</asp:PlaceHolder>
</form>
</body>
</html>
