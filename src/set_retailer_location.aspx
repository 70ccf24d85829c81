<%@ Page Inherits="Sydavia.set_retailer_location" AutoEventWireup="false" MasterPageFile="~/admin.Master" %>
<asp:Content ContentPlaceHolderID="cph_admin_body" runat="server">
    <asp:UpdatePanel ID="updatePanel_edit" runat="server">
        <ContentTemplate>
            <asp:Label ID="lbl_feedback" runat="server" />
            <asp:ListBox ID="lst_retailers" runat="server" AutoPostBack="true" />
            <asp:PlaceHolder ID="ph_retailer_location_details" runat="server">
                Postcode <asp:TextBox ID="tb_current_postcode" runat="server" />
                Latitude <asp:TextBox ID="tb_current_lat" runat="server" />
                Longitude <asp:TextBox ID="tb_current_long" runat="server" />
                <asp:Button ID="btn_set_location" runat="server" Text="Set location from postcode" />
            </asp:PlaceHolder>
        </ContentTemplate>
    </asp:UpdatePanel>
</asp:Content>
