<%@ Page Inherits="Sydavia._test_2" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head><title>Test 2</title></head>
<body>
<form id="form1" runat="server">
</form>
</body>
</html>
