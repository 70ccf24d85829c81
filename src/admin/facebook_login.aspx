<%@ Page Inherits="Sydavia.facebook_login" AutoEventWireup="false" MasterPageFile="~/admin.Master" %>
<asp:Content ContentPlaceHolderID="cph_admin_body" runat="server">
    <h1>Facebook login</h1>
    <p>Log in to Facebook as a manager of the company page to post from the back office.</p>
    <input type="button" value="Log in with Facebook" onclick="FB.login(function (response) { if (response.status === 'connected') document.getElementById('btn_hidden_redirect').click(); }, { scope: 'manage_pages,publish_pages' });" />
    <asp:Button ID="btn_hidden_redirect" runat="server" ClientIDMode="Static" Text="Continue" style="display:none" />
    <script type="text/javascript">
        (function (d) { var s = d.createElement('script'); s.src = '<asp:Literal runat="server" Text="<%$ AppSettings:facebook:SdkUrl %>" />#xfbml=1&version=v2.12&appId=<asp:Literal runat="server" Text="<%$ AppSettings:facebook:AppId %>" />'; d.body.appendChild(s); })(document);
    </script>
</asp:Content>
