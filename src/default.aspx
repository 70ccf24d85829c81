<%@ Page Inherits="Sydavia._default" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head>
    <title>Sydavia</title>
</head>
<body>
    <form id="form1" runat="server">
    </form>
</body>
</html>
