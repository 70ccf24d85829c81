<%@ Page Inherits="Sydavia._default1" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="login_v3" Src="~/controls/login_v3.ascx" %>
<!DOCTYPE html>
<html>
<head>
    <title>Sydavia sign in</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:ScriptManager ID="sm_1" runat="server" />
        <uc:login_v3 ID="login_control" runat="server" login_url="~/login/setup_user.ashx" logout_url="/login/" />
    </form>
</body>
</html>
