<%@ Control Inherits="Sydavia.admin_range_literature_form" AutoEventWireup="false" %>
<asp:UpdatePanel ID="updatePanel_edit" runat="server">
    <ContentTemplate>
        <asp:Panel ID="pnl_range_image_edit" runat="server">
            <asp:HiddenField ID="hf_native_lock_timestamp" runat="server" />
            <p>Literature <asp:ListBox ID="lst_literature_items" runat="server" Rows="1" />
                <asp:RequiredFieldValidator ID="val_literature_item" runat="server" ControlToValidate="lst_literature_items" InitialValue="0" ErrorMessage="Please choose a literature item" Text="*" ValidationGroup="form_group" />
                <asp:Button ID="btn_edit_range_literature_add" runat="server" Text="Add" ValidationGroup="form_group" /></p>
            <asp:Repeater ID="rpt_literature_items" runat="server">
                <ItemTemplate>
                    <p><asp:Label ID="lbl_literature_item_title" runat="server" /> <asp:Label ID="lbl_literature_item_pdf_filename" runat="server" /> <asp:Label ID="lbl_literature_item_file_date" runat="server" />
                        <asp:Button ID="btn_literature_item_up" runat="server" Text="Up" CausesValidation="false" OnClick="btn_literature_item_up_Click" />
                        <asp:Button ID="btn_literature_item_down" runat="server" Text="Down" CausesValidation="false" OnClick="btn_literature_item_down_Click" />
                        <asp:Button ID="btn_delete_literature_item" runat="server" Text="Remove" CausesValidation="false" OnClick="btn_delete_literature_item_Click" /></p>
                </ItemTemplate>
                <FooterTemplate>
                    <asp:Label ID="lbl_literature_items_empty" runat="server" Visible="false" Text="This range has no literature." />
                </FooterTemplate>
            </asp:Repeater>
            <p><asp:Button ID="btn_edit_range_literature_close" runat="server" Text="Close" CausesValidation="false" /></p>
        </asp:Panel>
        <div id="div_error_popup" style="visibility:hidden">
            <asp:Panel ID="pnl_form_feedback" runat="server">
                <asp:ValidationSummary ID="validation_summary_popup" runat="server" ValidationGroup="form_group" />
                <asp:LinkButton ID="lb_form_feedback_continue" runat="server" Text="Continue" CausesValidation="false" OnClientClick="document.getElementById('div_error_popup').style.visibility='hidden';return false;" />
            </asp:Panel>
        </div>
    </ContentTemplate>
</asp:UpdatePanel>
