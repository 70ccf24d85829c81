<%@ Page Inherits="Sydavia.create_asm_search_report" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head><title>ASM search report</title></head>
<body><form id="form1" runat="server"></form></body>
</html>
