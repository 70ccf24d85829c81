<%@ Page Inherits="Sydavia._test" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head><title>Test</title></head>
<body>
<form id="form1" runat="server">
</form>
</body>
</html>
