<%@ Page Inherits="Sydavia.home_manager_sydavia" AutoEventWireup="false" MasterPageFile="~/admin.Master" %>
<asp:Content ContentPlaceHolderID="cph_admin_body" runat="server">
    <h1>Home page carousel: Sydavia</h1>
    <asp:UpdatePanel ID="up_1" runat="server">
        <ContentTemplate>
            <p>Library image <asp:ListBox ID="lst_images" runat="server" Rows="1" />
                <asp:RequiredFieldValidator ID="val_image" runat="server" ControlToValidate="lst_images" InitialValue="0" ErrorMessage="Please choose an image" Text="*" ValidationGroup="form_group" /></p>
            <p>Position <asp:ListBox ID="lst_image_positions" runat="server" Rows="1">
                    <asp:ListItem Value="0">0%</asp:ListItem>
                    <asp:ListItem Value="10">10%</asp:ListItem>
                    <asp:ListItem Value="20">20%</asp:ListItem>
                    <asp:ListItem Value="30">30%</asp:ListItem>
                    <asp:ListItem Value="40">40%</asp:ListItem>
                    <asp:ListItem Value="50" Selected="True">50%</asp:ListItem>
                    <asp:ListItem Value="60">60%</asp:ListItem>
                    <asp:ListItem Value="70">70%</asp:ListItem>
                    <asp:ListItem Value="80">80%</asp:ListItem>
                    <asp:ListItem Value="90">90%</asp:ListItem>
                    <asp:ListItem Value="100">100%</asp:ListItem>
                </asp:ListBox></p>
            <p>Caption <asp:TextBox ID="tb_caption" runat="server" />
                <asp:RequiredFieldValidator ID="val_caption" runat="server" ControlToValidate="tb_caption" ErrorMessage="Please enter a caption" Text="*" ValidationGroup="form_group" /></p>
            <p>Link <asp:TextBox ID="tb_link" runat="server" />
                <asp:RequiredFieldValidator ID="val_link" runat="server" ControlToValidate="tb_link" ErrorMessage="Please enter a link" Text="*" ValidationGroup="form_group" /></p>
            <p><asp:Button ID="btn_add" runat="server" Text="Add image" ValidationGroup="form_group" /></p>
            <asp:Repeater ID="rpt_current_images" runat="server">
                <ItemTemplate>
                    <p><asp:Label ID="lbl_image_name" runat="server" /> <asp:Label ID="lbl_image_position" runat="server" />
                        <asp:Label ID="lbl_image_caption" runat="server" /> <asp:Label ID="lbl_image_link" runat="server" />
                        <asp:Button ID="btn_image_up" runat="server" Text="Up" CausesValidation="false" OnClick="btn_image_up_Click" />
                        <asp:Button ID="btn_image_down" runat="server" Text="Down" CausesValidation="false" OnClick="btn_image_down_Click" />
                        <asp:Button ID="btn_delete_image" runat="server" Text="Remove" CausesValidation="false" OnClick="btn_delete_image_Click" /></p>
                </ItemTemplate>
                <FooterTemplate>
                    <asp:Label ID="lbl_images_empty" runat="server" Text="No images." Visible="false" />
                </FooterTemplate>
            </asp:Repeater>
            <div id="div_error_popup" style="visibility:hidden">
                <asp:Panel ID="pnl_form_feedback" runat="server">
                    <asp:ValidationSummary ID="validation_summary_popup" runat="server" ValidationGroup="form_group" />
                    <asp:LinkButton ID="lb_form_feedback_continue" runat="server" Text="Continue" CausesValidation="false" OnClientClick="document.getElementById('div_error_popup').style.visibility='hidden';return false;" />
                </asp:Panel>
            </div>
        </ContentTemplate>
    </asp:UpdatePanel>
</asp:Content>
