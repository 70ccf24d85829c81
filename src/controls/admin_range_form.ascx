<%@ Control Inherits="Sydavia.admin_range_form" AutoEventWireup="false" %>
<asp:UpdatePanel ID="updatePanel_range_edit" runat="server">
    <ContentTemplate>
        <asp:Panel ID="pnl_range_edit" runat="server">
            <asp:HiddenField ID="hf_native_lock_timestamp" runat="server" />
            <p><asp:CheckBox ID="cb_edit_range_active" runat="server" Text="Active" />
                <asp:CheckBox ID="cb_edit_range_public_item" runat="server" Text="Public" /></p>
            <p>Name <asp:TextBox ID="tb_edit_range_name" runat="server" />
                <asp:RequiredFieldValidator ID="val_range_name" runat="server" ControlToValidate="tb_edit_range_name" ErrorMessage="Please enter a range name" Text="*" ValidationGroup="form_group" />
                <asp:CustomValidator ID="custom_val_range_name" runat="server" Text="*" ValidationGroup="form_group" /></p>
            <p>Code <asp:TextBox ID="tb_edit_range_code" runat="server" />
                <asp:RequiredFieldValidator ID="val_range_code" runat="server" ControlToValidate="tb_edit_range_code" ErrorMessage="Please enter a range code" Text="*" ValidationGroup="form_group" /></p>
            <p>Description <asp:TextBox ID="tb_edit_range_description" runat="server" TextMode="MultiLine" /></p>
            <p>SEO phrase <asp:TextBox ID="tb_edit_range_SEO_phrase" runat="server" /></p>
            <p>Page title <asp:TextBox ID="tb_edit_range_page_title" runat="server" /></p>
            <p>Page description <asp:TextBox ID="tb_edit_range_page_description" runat="server" TextMode="MultiLine" /></p>
            <p>Collection <asp:ListBox ID="lst_collections" runat="server" Rows="1" DataValueField="ID" DataTextField="collection_name" />
                <asp:RequiredFieldValidator ID="val_collection" runat="server" ControlToValidate="lst_collections" InitialValue="0" ErrorMessage="Please choose a collection" Text="*" ValidationGroup="form_group" /></p>
            <p><asp:CheckBox ID="cb_edit_range_simply_sydavia" runat="server" Text="Simply Sydavia" />
                <asp:CheckBox ID="cb_edit_range_bespoke_painted" runat="server" Text="Bespoke painted" />
                <asp:CheckBox ID="cb_edit_range_tailored_fit" runat="server" Text="Tailored fit" /></p>
            <p>
                <asp:Button ID="btn_edit_range_save" runat="server" Text="Save" ValidationGroup="form_group" />
                <asp:Button ID="btn_edit_range_revert" runat="server" Text="Revert" CausesValidation="false" />
                <asp:Button ID="btn_cancel_add" runat="server" Text="Cancel" CausesValidation="false" />
                <asp:Button ID="btn_edit_range_delete" runat="server" Text="Delete" CausesValidation="false" Visible="false" />
                <asp:Button ID="btn_discontinue_range" runat="server" Text="Discontinue" CausesValidation="false" />
            </p>
        </asp:Panel>
        <div id="div_error_popup" style="visibility:hidden">
            <asp:Panel ID="pnl_form_feedback" runat="server">
                <asp:ValidationSummary ID="validation_summary_popup" runat="server" ValidationGroup="form_group" />
                <asp:LinkButton ID="lb_form_feedback_continue" runat="server" Text="Continue" CausesValidation="false" OnClientClick="document.getElementById('div_error_popup').style.visibility='hidden';return false;" />
            </asp:Panel>
        </div>
        <div id="discontinue_overview_div" style="visibility:hidden">
            <p>Discontinue <asp:Label ID="lbl_preview_discontinue_range_name" runat="server" />? These move to the archive or lose the range:</p>
            <p>Products <asp:Label ID="lbl_preview_product_count" runat="server" />, images <asp:Label ID="lbl_preview_image_count" runat="server" />,
                your kitchens <asp:Label ID="lbl_preview_your_kitchen_count" runat="server" />, kitchens of the season <asp:Label ID="lbl_preview_kos_count" runat="server" />,
                related ranges <asp:Label ID="lbl_preview_related_items_our_kitchens" runat="server" />, related kitchens <asp:Label ID="lbl_preview_related_items_your_kitchens" runat="server" />,
                news <asp:Label ID="lbl_preview_related_items_news" runat="server" />, retailer displays <asp:Label ID="lbl_preview_retailer_display_count" runat="server" /></p>
            <asp:Button ID="btn_confirm_discontinue" runat="server" Text="Discontinue" CausesValidation="false" />
            <asp:Button ID="btn_cancel_discontinue" runat="server" Text="Cancel" CausesValidation="false" OnClientClick="document.getElementById('discontinue_overview_div').style.visibility='hidden';return false;" />
        </div>
    </ContentTemplate>
</asp:UpdatePanel>
