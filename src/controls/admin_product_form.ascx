<%@ Control Inherits="Sydavia.admin_product_form" AutoEventWireup="false" %>
<asp:UpdatePanel ID="updatePanel_product_edit" runat="server">
    <ContentTemplate>
        <asp:Panel ID="pnl_product_edit" runat="server">
            <asp:HiddenField ID="hf_native_lock_timestamp" runat="server" />
            <p>Finish <asp:ListBox ID="lst_product_finishes" runat="server" Rows="1" />
                <asp:RequiredFieldValidator ID="val_product_finish" runat="server" ControlToValidate="lst_product_finishes" InitialValue="0" ErrorMessage="Please choose a finish" Text="*" ValidationGroup="form_group" />
                <asp:CustomValidator ID="custom_val_product_exists" runat="server" Text="*" ValidationGroup="form_group" /></p>
            <p><asp:CheckBox ID="cb_edit_product_public" runat="server" Text="Public" />
                <asp:CheckBox ID="cb_edit_product_stock" runat="server" Text="Stock" />
                <asp:CheckBox ID="cb_edit_product_seasonal_finish" runat="server" Text="Seasonal finish" />
                <asp:CheckBox ID="cb_edit_product_new_finish" runat="server" Text="New finish" />
                <asp:CheckBox ID="cb_edit_product_sample_door" runat="server" Text="Sample door" /></p>
            <p>Sample door image <asp:ListBox ID="lst_images" runat="server" Rows="1" /></p>
            <p><asp:Button ID="btn_edit_product_add" runat="server" Text="Add" ValidationGroup="form_group" /></p>
            <asp:Repeater ID="rpt_products" runat="server">
                <ItemTemplate>
                    <p><asp:Label ID="lbl_product_name" runat="server" />
                        <label id="label_for_cb_edit_existing_public" runat="server">Public</label> <asp:CheckBox ID="cb_edit_existing_public" runat="server" />
                        <label id="label_for_cb_edit_existing_stock" runat="server">Stock</label> <asp:CheckBox ID="cb_edit_existing_stock" runat="server" />
                        <label id="label_for_cb_edit_existing_seasonal_finish" runat="server">Seasonal</label> <asp:CheckBox ID="cb_edit_existing_seasonal_finish" runat="server" />
                        <label id="label_for_cb_edit_existing_new_finish" runat="server">New</label> <asp:CheckBox ID="cb_edit_existing_new_finish" runat="server" />
                        <label id="label_for_cb_edit_existing_sample_door" runat="server">Sample door</label> <asp:CheckBox ID="cb_edit_existing_sample_door" runat="server" />
                        <asp:Label ID="lbl_existing_sample_door_image_filename" runat="server" />
                        <asp:Button ID="btn_apply_existing_product_settings" runat="server" Text="Apply" CausesValidation="false" />
                        <asp:Button ID="btn_discontinue_product" runat="server" Text="Discontinue" CausesValidation="false" OnClick="btn_discontinue_product_Click" />
                        <asp:Button ID="btn_delete_product" runat="server" Text="Delete" CausesValidation="false" OnClick="btn_delete_product_Click" /></p>
                </ItemTemplate>
                <FooterTemplate>
                    <asp:Label ID="lbl_products_empty" runat="server" Visible="false" Text="This range has no products." />
                </FooterTemplate>
            </asp:Repeater>
            <p><asp:Button ID="btn_edit_product_close" runat="server" Text="Close" CausesValidation="false" /></p>
        </asp:Panel>
        <div id="div_error_popup" style="visibility:hidden">
            <asp:Panel ID="pnl_form_feedback" runat="server">
                <asp:ValidationSummary ID="validation_summary_popup" runat="server" ValidationGroup="form_group" />
                <asp:LinkButton ID="lb_form_feedback_continue" runat="server" Text="Continue" CausesValidation="false" OnClientClick="document.getElementById('div_error_popup').style.visibility='hidden';return false;" />
            </asp:Panel>
        </div>
        <div id="discontinue_overview_div" style="visibility:hidden">
            <p>Discontinue <asp:Label ID="lbl_preview_discontinue_product_name" runat="server" />? These move to the archive or lose the product:</p>
            <p>Images <asp:Label ID="lbl_preview_image_count" runat="server" />, your kitchens <asp:Label ID="lbl_preview_your_kitchen_count" runat="server" />,
                kitchens of the season <asp:Label ID="lbl_preview_kos_count" runat="server" />, news <asp:Label ID="lbl_preview_related_items_news" runat="server" />,
                retailer displays <asp:Label ID="lbl_preview_retailer_display_count" runat="server" /></p>
            <asp:Button ID="btn_confirm_discontinue" runat="server" Text="Discontinue" CausesValidation="false" />
            <asp:Button ID="btn_cancel_discontinue" runat="server" Text="Cancel" CausesValidation="false" OnClientClick="document.getElementById('discontinue_overview_div').style.visibility='hidden';return false;" />
        </div>
    </ContentTemplate>
</asp:UpdatePanel>
