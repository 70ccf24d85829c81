<%@ Control Inherits="Sydavia.admin_range_unit_form" AutoEventWireup="false" %>
<asp:UpdatePanel ID="updatePanel_edit" runat="server">
    <ContentTemplate>
        <asp:Panel ID="pnl_range_unit_edit" runat="server">
            <asp:HiddenField ID="hf_native_lock_timestamp" runat="server" />
            <p>Unit name <asp:TextBox ID="tb_unit_name" runat="server" />
                <asp:RequiredFieldValidator ID="val_unit_name" runat="server" ControlToValidate="tb_unit_name" ErrorMessage="Please enter a unit name" Text="*" ValidationGroup="form_group" /></p>
            <p>Image <asp:ListBox ID="lst_images" runat="server" Rows="1" />
                <asp:RequiredFieldValidator ID="val_image" runat="server" ControlToValidate="lst_images" InitialValue="0" ErrorMessage="Please choose an image" Text="*" ValidationGroup="form_group" /></p>
            <p><asp:Button ID="btn_edit_range_unit_add" runat="server" Text="Add" ValidationGroup="form_group" /></p>
            <asp:Repeater ID="rpt_images" runat="server">
                <ItemTemplate>
                    <p><asp:Label ID="lbl_unit_name" runat="server" /> <asp:Label ID="lbl_image_name" runat="server" />
                        <asp:Button ID="btn_image_up" runat="server" Text="Up" CausesValidation="false" OnClick="btn_image_up_Click" />
                        <asp:Button ID="btn_image_down" runat="server" Text="Down" CausesValidation="false" OnClick="btn_image_down_Click" />
                        <asp:Button ID="btn_delete_image" runat="server" Text="Remove" CausesValidation="false" OnClick="btn_delete_image_Click" /></p>
                </ItemTemplate>
                <FooterTemplate>
                    <asp:Label ID="lbl_images_empty" runat="server" Visible="false" Text="This range has no units." />
                </FooterTemplate>
            </asp:Repeater>
            <p><asp:Button ID="btn_edit_range_unit_close" runat="server" Text="Close" CausesValidation="false" /></p>
        </asp:Panel>
        <div id="div_error_popup" style="visibility:hidden">
            <asp:Panel ID="pnl_form_feedback" runat="server">
                <asp:ValidationSummary ID="validation_summary_popup" runat="server" ValidationGroup="form_group" />
                <asp:LinkButton ID="lb_form_feedback_continue" runat="server" Text="Continue" CausesValidation="false" OnClientClick="document.getElementById('div_error_popup').style.visibility='hidden';return false;" />
            </asp:Panel>
        </div>
    </ContentTemplate>
</asp:UpdatePanel>
