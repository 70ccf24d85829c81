<%@ Page Inherits="Sydavia.captions" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Captions</title>
</head>
<body>
    <form id="form1" runat="server">
        <p>Library image ID <asp:TextBox ID="tb_image_name" runat="server" />
            <asp:Button ID="btn_generate_caption" runat="server" Text="Generate caption" /></p>
        <p><asp:Label ID="lbl_caption_result" runat="server" /></p>
    </form>
</body>
</html>
