<%@ Control Inherits="Sydavia.admin_km_guarantee_registration_form" AutoEventWireup="false" %>
<asp:UpdatePanel ID="updatePanel_edit" runat="server">
    <ContentTemplate>
        <asp:Panel ID="pnl_edit" runat="server">
            <asp:HiddenField ID="hf_native_lock_timestamp" runat="server" />
            <p>First name <asp:TextBox ID="tb_first_name" runat="server" ReadOnly="true" /></p>
            <p>Last name <asp:TextBox ID="tb_last_name" runat="server" ReadOnly="true" /></p>
            <p>E-mail <asp:TextBox ID="tb_email" runat="server" ReadOnly="true" /></p>
            <p>Phone <asp:TextBox ID="tb_phone_number" runat="server" ReadOnly="true" /></p>
            <p>Street address <asp:TextBox ID="tb_street_address" runat="server" ReadOnly="true" /></p>
            <p>Address line 2 <asp:TextBox ID="tb_address_line_2" runat="server" ReadOnly="true" /></p>
            <p>City <asp:TextBox ID="tb_city" runat="server" ReadOnly="true" /></p>
            <p>County <asp:TextBox ID="tb_county" runat="server" ReadOnly="true" /></p>
            <p>Postcode <asp:TextBox ID="tb_postcode" runat="server" ReadOnly="true" /></p>
            <p>Date of purchase <asp:TextBox ID="tb_date_of_purchase" runat="server" ReadOnly="true" /></p>
            <p>Retailer <asp:TextBox ID="tb_retailer" runat="server" ReadOnly="true" /></p>
            <p>Order reference <asp:TextBox ID="tb_order_reference" runat="server" ReadOnly="true" /></p>
            <p>Feedback <asp:TextBox ID="tb_feedback" runat="server" TextMode="MultiLine" ReadOnly="true" /></p>
            <p><asp:CheckBox ID="cb_keep_me_up_to_date" runat="server" Text="Keep me up to date" Enabled="false" /></p>
            <p>
                <asp:Button ID="btn_edit_save" runat="server" Text="Close" />
                <asp:Button ID="btn_edit_revert" runat="server" Text="Revert" CausesValidation="false" />
                <asp:Button ID="btn_cancel_add" runat="server" Text="Cancel" CausesValidation="false" />
                <asp:Button ID="btn_edit_delete" runat="server" Text="Delete" CausesValidation="false" Visible="false" />
            </p>
        </asp:Panel>
        <div id="div_error_popup" style="visibility:hidden">
            <asp:Panel ID="pnl_form_feedback" runat="server">
                <asp:ValidationSummary ID="validation_summary_popup" runat="server" />
                <asp:LinkButton ID="lb_form_feedback_continue" runat="server" Text="Continue" CausesValidation="false" OnClientClick="document.getElementById('div_error_popup').style.visibility='hidden';return false;" />
            </asp:Panel>
        </div>
    </ContentTemplate>
</asp:UpdatePanel>
