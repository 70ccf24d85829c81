<%@ Control Inherits="Sydavia.admin_finish_form" AutoEventWireup="false" %>
<asp:UpdatePanel ID="updatePanel_finish_edit" runat="server">
    <ContentTemplate>
        <asp:Panel ID="pnl_finish_edit" runat="server">
            <asp:HiddenField ID="hf_native_lock_timestamp" runat="server" />
            <p><asp:CheckBox ID="cb_edit_finish_active" runat="server" Text="Active" />
                <asp:CheckBox ID="cb_edit_finish_public_item" runat="server" Text="Public" /></p>
            <p>Name <asp:TextBox ID="tb_edit_finish_name" runat="server" />
                <asp:RequiredFieldValidator ID="val_finish_name" runat="server" ControlToValidate="tb_edit_finish_name" ErrorMessage="Please enter a finish name" Text="*" ValidationGroup="form_group" /></p>
            <p>Code <asp:TextBox ID="tb_edit_finish_code" runat="server" />
                <asp:RequiredFieldValidator ID="val_finish_code" runat="server" ControlToValidate="tb_edit_finish_code" ErrorMessage="Please enter a finish code" Text="*" ValidationGroup="form_group" /></p>
            <p>Finish type <asp:ListBox ID="lst_finish_types" runat="server" Rows="1" DataValueField="ID" DataTextField="name" />
                <asp:RequiredFieldValidator ID="val_finish_type" runat="server" ControlToValidate="lst_finish_types" InitialValue="0" ErrorMessage="Please choose a finish type" Text="*" ValidationGroup="form_group" /></p>
            <p>SEO phrase <asp:TextBox ID="tb_edit_finish_SEO_phrase" runat="server" /></p>
            <p>RGB <asp:TextBox ID="tb_edit_r_value" runat="server" Columns="3" /> <asp:TextBox ID="tb_edit_g_value" runat="server" Columns="3" /> <asp:TextBox ID="tb_edit_b_value" runat="server" Columns="3" /></p>
            <p>CMYK <asp:TextBox ID="tb_edit_c_value" runat="server" Columns="3" /> <asp:TextBox ID="tb_edit_m_value" runat="server" Columns="3" /> <asp:TextBox ID="tb_edit_y_value" runat="server" Columns="3" /> <asp:TextBox ID="tb_edit_k_value" runat="server" Columns="3" /></p>
            <p>Image <asp:ListBox ID="lst_finish_images" runat="server" Rows="1" /></p>
            <p><asp:CheckBox ID="cb_edit_finish_display_on_tab" runat="server" Text="Show on the finishes tab" />
                Display order <asp:TextBox ID="tb_edit_finish_display_order" runat="server" Columns="3" /></p>
            <p>
                <asp:Button ID="btn_edit_finish_close" runat="server" Text="Close" ValidationGroup="form_group" />
                <asp:Button ID="btn_edit_finish_revert" runat="server" Text="Revert" CausesValidation="false" />
                <asp:Button ID="btn_cancel_add" runat="server" Text="Cancel" CausesValidation="false" />
                <asp:Button ID="btn_edit_finish_delete" runat="server" Text="Delete" CausesValidation="false" Visible="false" />
                <asp:Button ID="btn_discontinue_finish" runat="server" Text="Discontinue" CausesValidation="false" />
            </p>
        </asp:Panel>
        <div id="div_error_popup" style="visibility:hidden">
            <asp:Panel ID="pnl_form_feedback" runat="server">
                <asp:ValidationSummary ID="validation_summary_popup" runat="server" ValidationGroup="form_group" />
                <asp:LinkButton ID="lb_form_feedback_continue" runat="server" Text="Continue" CausesValidation="false" OnClientClick="document.getElementById('div_error_popup').style.visibility='hidden';return false;" />
            </asp:Panel>
        </div>
        <div id="discontinue_overview_div" style="visibility:hidden">
            <p>Discontinue <asp:Label ID="lbl_preview_discontinue_finish_name" runat="server" />? These move to the archive or lose the finish:</p>
            <p>Products <asp:Label ID="lbl_preview_product_count" runat="server" />, images <asp:Label ID="lbl_preview_image_count" runat="server" />,
                your kitchens <asp:Label ID="lbl_preview_your_kitchen_count" runat="server" />, kitchens of the season <asp:Label ID="lbl_preview_kos_count" runat="server" />,
                news <asp:Label ID="lbl_preview_related_items_news" runat="server" />, retailer displays <asp:Label ID="lbl_preview_retailer_display_count" runat="server" /></p>
            <asp:Button ID="btn_confirm_discontinue" runat="server" Text="Discontinue" CausesValidation="false" />
            <asp:Button ID="btn_cancel_discontinue" runat="server" Text="Cancel" CausesValidation="false" OnClientClick="document.getElementById('discontinue_overview_div').style.visibility='hidden';return false;" />
        </div>
    </ContentTemplate>
</asp:UpdatePanel>
