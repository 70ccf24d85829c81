<%@ Page Inherits="Sydavia.prospective_retailers" AutoEventWireup="false" EnableEventValidation="false" %>
<%-- Page_Load rebinds the repeater on every postback, so the clicked row button is raised from the replaced control tree, which event validation refuses. --%>
<!DOCTYPE html>
<html>
<head runat="server"><title>Prospective retailers</title></head>
<body>
<form id="form1" runat="server">
  <asp:ScriptManager ID="sm_1" runat="server" />
  <asp:UpdatePanel ID="up_prospective_retailers" runat="server">
    <ContentTemplate>
      <asp:PlaceHolder ID="ph_prospective_retailers_valid" runat="server">
        <h1>Prospective retailers added last month</h1>
        <asp:Repeater ID="rpt_prospective_retailers" runat="server">
          <ItemTemplate>
            <div class="prospective_retailer">
              <h2><asp:Literal ID="lit_retailer_name" runat="server" /></h2>
              <p><asp:Literal ID="lit_retailer_full_address" runat="server" /></p>
              <p><asp:Literal ID="lit_retailer_contact_names" runat="server" /></p>
              <asp:PlaceHolder ID="ph_remove_button_sydavia" runat="server"><asp:Button ID="btn_remove_sydavia" runat="server" Text="Remove from Sydavia" OnClick="btn_remove_sydavia_Click" /></asp:PlaceHolder>
              <asp:PlaceHolder ID="ph_remove_button_km" runat="server"><asp:Button ID="btn_remove_km" runat="server" Text="Remove from Kitchen Makers" OnClick="btn_remove_km_Click" /></asp:PlaceHolder>
              <asp:PlaceHolder ID="ph_remove_button_oblavik" runat="server"><asp:Button ID="btn_remove_oblavik" runat="server" Text="Remove from OBLAVIK" OnClick="btn_remove_oblavik_Click" /></asp:PlaceHolder>
              <asp:Button ID="btn_extend" runat="server" Text="Extend" OnClick="btn_extend_Click" />
              <asp:Button ID="btn_extend_all" runat="server" Text="Extend all" OnClick="btn_extend_all_Click" />
            </div>
          </ItemTemplate>
        </asp:Repeater>
      </asp:PlaceHolder>
      <asp:PlaceHolder ID="ph_prospective_retailers_invalid" runat="server">
        <p>This link is not valid or has expired.</p>
      </asp:PlaceHolder>
    </ContentTemplate>
  </asp:UpdatePanel>
</form>
</body>
</html>
