<%@ Page Inherits="Sydavia._default3" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Order Online</title></head>
<body><form id="form1" runat="server"></form></body>
</html>
