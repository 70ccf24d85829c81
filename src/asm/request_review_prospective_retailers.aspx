<%@ Page Inherits="Sydavia.request_review_prospective_retailers" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head><title>Prospective retailers</title></head>
<body><form id="form1" runat="server"></form></body>
</html>
