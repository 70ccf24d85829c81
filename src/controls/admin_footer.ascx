<%@ Control Inherits="Sydavia.admin_footer" AutoEventWireup="false" %>
<div class="admin_footer"></div>
