<%@ Control Inherits="Sydavia.admin_your_project_product_form" AutoEventWireup="false" %>
<asp:UpdatePanel ID="updatePanel_edit" runat="server">
    <ContentTemplate>
        <asp:Panel ID="pnl_edit" runat="server">
            <asp:HiddenField ID="hf_native_lock_timestamp" runat="server" />
            <p>Collection <asp:ListBox ID="lst_retailer_display_collections" runat="server" Rows="1" AutoPostBack="true" />
                <asp:RequiredFieldValidator ID="val_retailer_display_collection" runat="server" ControlToValidate="lst_retailer_display_collections" InitialValue="0" ErrorMessage="Please choose a collection" Text="*" ValidationGroup="form_group" /></p>
            <p>Range <asp:ListBox ID="lst_retailer_display_ranges" runat="server" Rows="1" AutoPostBack="true" />
                <asp:RequiredFieldValidator ID="val_retailer_display_range" runat="server" ControlToValidate="lst_retailer_display_ranges" InitialValue="0" ErrorMessage="Please choose a range" Text="*" ValidationGroup="form_group" /></p>
            <p>Product <asp:ListBox ID="lst_retailer_display_products" runat="server" Rows="1" />
                <asp:RequiredFieldValidator ID="val_retailer_display_product" runat="server" ControlToValidate="lst_retailer_display_products" InitialValue="0" ErrorMessage="Please choose a product" Text="*" ValidationGroup="form_group" />
                <asp:CustomValidator ID="custom_val_project_product_exists" runat="server" Text="*" ValidationGroup="form_group" /></p>
            <p><asp:Button ID="btn_edit_project_product_add" runat="server" Text="Add product" ValidationGroup="form_group" /></p>
            <asp:Repeater ID="rpt_project_products" runat="server">
                <ItemTemplate>
                    <p><asp:Label ID="lbl_project_product" runat="server" />
                        <asp:Button ID="btn_delete_project_product" runat="server" Text="Remove" CausesValidation="false" OnClick="btn_delete_project_product_Click" /></p>
                </ItemTemplate>
                <FooterTemplate>
                    <asp:Label ID="lbl_project_products_empty" runat="server" Text="No products linked." Visible="false" />
                </FooterTemplate>
            </asp:Repeater>
            <p><asp:Button ID="btn_edit_project_products_close" runat="server" Text="Close" CausesValidation="false" /></p>
        </asp:Panel>
        <div id="div_error_popup" style="visibility:hidden">
            <asp:Panel ID="pnl_form_feedback" runat="server">
                <asp:ValidationSummary ID="validation_summary_popup" runat="server" ValidationGroup="form_group" />
                <asp:LinkButton ID="lb_form_feedback_continue" runat="server" Text="Continue" CausesValidation="false" OnClientClick="document.getElementById('div_error_popup').style.visibility='hidden';return false;" />
            </asp:Panel>
        </div>
    </ContentTemplate>
</asp:UpdatePanel>
