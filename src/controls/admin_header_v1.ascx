<%@ Control Inherits="Sydavia.admin_header_v1" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="admin_main_menu" Src="~/controls/admin_main_menu.ascx" %>
<div class="admin_header"><uc:admin_main_menu ID="ucMainMenu" runat="server" /></div>
