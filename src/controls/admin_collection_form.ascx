<%@ Control Inherits="Sydavia.admin_collection_form" AutoEventWireup="false" %>
<asp:UpdatePanel ID="updatePanel_collection_edit" runat="server">
    <ContentTemplate>
        <asp:Panel ID="pnl_collection_edit" runat="server">
            <asp:HiddenField ID="hf_native_lock_timestamp" runat="server" />
            <p><asp:CheckBox ID="cb_edit_collection_active" runat="server" Text="Active" />
                <asp:CheckBox ID="cb_edit_collection_public_item" runat="server" Text="Public" /></p>
            <p>Name <asp:TextBox ID="tb_edit_collection_name" runat="server" />
                <asp:RequiredFieldValidator ID="val_collection_name" runat="server" ControlToValidate="tb_edit_collection_name" ErrorMessage="Please enter a collection name" Text="*" ValidationGroup="form_group" />
                <asp:CustomValidator ID="custom_val_collection_name" runat="server" Text="*" ValidationGroup="form_group" /></p>
            <p>Full name <asp:TextBox ID="tb_edit_collection_full_name" runat="server" />
                <asp:RequiredFieldValidator ID="val_collection_full_name" runat="server" ControlToValidate="tb_edit_collection_full_name" ErrorMessage="Please enter the full name" Text="*" ValidationGroup="form_group" /></p>
            <p>Description <asp:TextBox ID="tb_edit_collection_description" runat="server" TextMode="MultiLine" /></p>
            <p>Product family <asp:ListBox ID="lst_product_family" runat="server" Rows="1" />
                <asp:RequiredFieldValidator ID="val_product_family" runat="server" ControlToValidate="lst_product_family" InitialValue="0" ErrorMessage="Please choose a product family" Text="*" ValidationGroup="form_group" /></p>
            <p>Image <asp:ListBox ID="lst_collection_images" runat="server" Rows="1" /></p>
            <p>Display order <asp:TextBox ID="tb_edit_collection_display_order" runat="server" />
                <asp:RequiredFieldValidator ID="val_display_order" runat="server" ControlToValidate="tb_edit_collection_display_order" ErrorMessage="Please enter a display order" Text="*" ValidationGroup="form_group" />
                <asp:CompareValidator ID="val_display_order_integer" runat="server" ControlToValidate="tb_edit_collection_display_order" Operator="DataTypeCheck" Type="Integer" ErrorMessage="The display order must be a whole number" Text="*" ValidationGroup="form_group" /></p>
            <p><asp:CheckBox ID="cb_edit_collection_display_on_sydavia_site" runat="server" Text="Show on the Sydavia site" />
                <asp:CheckBox ID="cb_edit_collection_display_on_oblavik_site" runat="server" Text="Show on the Oblavik site" />
                <asp:CheckBox ID="cb_edit_collection_display_in_caption" runat="server" Text="Show in captions" /></p>
            <p>
                <asp:Button ID="btn_edit_collection_save" runat="server" Text="Save" ValidationGroup="form_group" />
                <asp:Button ID="btn_edit_collection_revert" runat="server" Text="Revert" CausesValidation="false" />
                <asp:Button ID="btn_cancel_add" runat="server" Text="Cancel" CausesValidation="false" />
                <asp:Button ID="btn_edit_collection_delete" runat="server" Text="Delete" CausesValidation="false" Visible="false" />
                <asp:Button ID="btn_discontinue_collection" runat="server" Text="Discontinue" CausesValidation="false" />
            </p>
        </asp:Panel>
        <div id="div_error_popup" style="visibility:hidden">
            <asp:Panel ID="pnl_form_feedback" runat="server">
                <asp:ValidationSummary ID="validation_summary_popup" runat="server" ValidationGroup="form_group" />
                <asp:LinkButton ID="lb_form_feedback_continue" runat="server" Text="Continue" CausesValidation="false" OnClientClick="document.getElementById('div_error_popup').style.visibility='hidden';return false;" />
            </asp:Panel>
        </div>
        <asp:Panel ID="pnl_discontinue_collection_confirmation" runat="server" Visible="false">
            <p>Discontinue <asp:Label ID="lbl_preview_discontinue_collection_name" runat="server" />? It moves to the archive.</p>
            <asp:Button ID="btn_confirm_discontinue" runat="server" Text="Discontinue" CausesValidation="false" />
            <asp:Button ID="btn_cancel_discontinue" runat="server" Text="Cancel" CausesValidation="false" />
        </asp:Panel>
    </ContentTemplate>
</asp:UpdatePanel>
