<%@ Page Inherits="Sydavia._test_survey" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head><title>Test survey</title></head>
<body>
<form id="form1" runat="server">
</form>
</body>
</html>
