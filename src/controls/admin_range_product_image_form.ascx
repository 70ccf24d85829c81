<%@ Control Inherits="Sydavia.admin_range_product_image_form" AutoEventWireup="false" %>
<asp:UpdatePanel ID="updatePanel_edit" runat="server">
    <ContentTemplate>
        <asp:Panel ID="pnl_range_door_edit" runat="server">
            <asp:HiddenField ID="hf_native_lock_timestamp" runat="server" />
            <asp:HiddenField ID="hf_door_range_search_image_owner_id" runat="server" />
            <p>Door name <asp:TextBox ID="tb_range_door_name" runat="server" />
                <asp:RequiredFieldValidator ID="val_door_name" runat="server" ControlToValidate="tb_range_door_name" ErrorMessage="Please enter a door name" Text="*" ValidationGroup="form_group" /></p>
            <p>Image <asp:ListBox ID="lst_images" runat="server" Rows="1" />
                <asp:RequiredFieldValidator ID="val_image" runat="server" ControlToValidate="lst_images" InitialValue="0" ErrorMessage="Please choose an image" Text="*" ValidationGroup="form_group" /></p>
            <p><asp:CheckBox ID="cb_edit_range_door_search_image" runat="server" Text="Search image" />
                <asp:Label ID="lbl_search_image_info" runat="server" Text="(the range search shows one door image; ticking this replaces it)" /></p>
            <p><asp:Button ID="btn_edit_range_door_add" runat="server" Text="Add" ValidationGroup="form_group" /></p>
            <asp:Repeater ID="rpt_range_doors" runat="server">
                <ItemTemplate>
                    <p><asp:Label ID="lbl_door_name" runat="server" /> <asp:Label ID="lbl_door_image_name" runat="server" />
                        <asp:Label ID="lbl_door_image_search" runat="server" Text="(search image)" />
                        <asp:Button ID="btn_image_up" runat="server" Text="Up" CausesValidation="false" OnClick="btn_image_up_Click" />
                        <asp:Button ID="btn_image_down" runat="server" Text="Down" CausesValidation="false" OnClick="btn_image_down_Click" />
                        <asp:Button ID="btn_delete_door" runat="server" Text="Remove" CausesValidation="false" OnClick="btn_delete_door_Click" /></p>
                </ItemTemplate>
                <FooterTemplate>
                    <asp:Label ID="lbl_doors_empty" runat="server" Visible="false" Text="This range has no door images." />
                </FooterTemplate>
            </asp:Repeater>
            <p><asp:Button ID="btn_edit_range_door_close" runat="server" Text="Close" CausesValidation="false" /></p>
        </asp:Panel>
        <div id="div_error_popup" style="visibility:hidden">
            <asp:Panel ID="pnl_form_feedback" runat="server">
                <asp:ValidationSummary ID="validation_summary_popup" runat="server" ValidationGroup="form_group" />
                <asp:LinkButton ID="lb_form_feedback_continue" runat="server" Text="Continue" CausesValidation="false" OnClientClick="document.getElementById('div_error_popup').style.visibility='hidden';return false;" />
            </asp:Panel>
        </div>
    </ContentTemplate>
</asp:UpdatePanel>
