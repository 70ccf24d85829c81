<%@ Control Inherits="Sydavia.admin_range_fader_image_form" AutoEventWireup="false" %>
<asp:UpdatePanel ID="updatePanel_edit" runat="server">
    <ContentTemplate>
        <asp:Panel ID="pnl_range_image_edit" runat="server">
            <asp:HiddenField ID="hf_native_lock_timestamp" runat="server" />
            <p>Image <asp:ListBox ID="lst_images" runat="server" Rows="1" />
                <asp:RequiredFieldValidator ID="val_image" runat="server" ControlToValidate="lst_images" InitialValue="0" ErrorMessage="Please choose an image" Text="*" ValidationGroup="form_group" /></p>
            <p>Vertical position <asp:ListBox ID="lst_image_positions" runat="server" Rows="1">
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
            <p><asp:Button ID="btn_edit_range_image_add" runat="server" Text="Add" ValidationGroup="form_group" /></p>
            <asp:Repeater ID="rpt_images" runat="server">
                <ItemTemplate>
                    <p><asp:Label ID="lbl_image_name" runat="server" /> <asp:Label ID="lbl_image_position" runat="server" />
                        <asp:Button ID="btn_image_up" runat="server" Text="Up" CausesValidation="false" OnClick="btn_image_up_Click" />
                        <asp:Button ID="btn_image_down" runat="server" Text="Down" CausesValidation="false" OnClick="btn_image_down_Click" />
                        <asp:Button ID="btn_delete_image" runat="server" Text="Remove" CausesValidation="false" OnClick="btn_delete_image_Click" /></p>
                </ItemTemplate>
                <FooterTemplate>
                    <asp:Label ID="lbl_images_empty" runat="server" Visible="false" Text="This range has no slider images." />
                </FooterTemplate>
            </asp:Repeater>
            <p><asp:Button ID="btn_edit_range_image_close" runat="server" Text="Close" CausesValidation="false" /></p>
        </asp:Panel>
        <div id="div_error_popup" style="visibility:hidden">
            <asp:Panel ID="pnl_form_feedback" runat="server">
                <asp:ValidationSummary ID="validation_summary_popup" runat="server" ValidationGroup="form_group" />
                <asp:LinkButton ID="lb_form_feedback_continue" runat="server" Text="Continue" CausesValidation="false" OnClientClick="document.getElementById('div_error_popup').style.visibility='hidden';return false;" />
            </asp:Panel>
        </div>
    </ContentTemplate>
</asp:UpdatePanel>
