<%@ Control Inherits="Sydavia.admin_news_form" AutoEventWireup="false" %>
<asp:UpdatePanel ID="updatePanel_edit" runat="server">
    <ContentTemplate>
        <asp:Panel ID="pnl_edit" runat="server">
            <asp:HiddenField ID="hf_native_lock_timestamp" runat="server" />
            <asp:PlaceHolder ID="ph_edit_redundant_record" runat="server" Visible="false"><p>This story is archived.</p></asp:PlaceHolder>
            <p><asp:CheckBox ID="cb_edit_active" runat="server" Text="Active" />
                <asp:CheckBox ID="cb_display_on_sydavia_site" runat="server" Text="Show on the Sydavia site" />
                <asp:CheckBox ID="cb_display_on_oblavik_site" runat="server" Text="Show on the Oblavik site" /></p>
            <p>Headline <asp:TextBox ID="tb_edit_headline" runat="server" />
                <asp:RequiredFieldValidator ID="val_headline" runat="server" ControlToValidate="tb_edit_headline" ErrorMessage="Please enter a headline" Text="*" ValidationGroup="form_group" /></p>
            <p>Introduction <asp:TextBox ID="tb_edit_introduction" runat="server" /></p>
            <p>Story <asp:TextBox ID="tb_edit_story" runat="server" TextMode="MultiLine" /></p>
            <p>Quote <asp:TextBox ID="tb_edit_quote" runat="server" /></p>
            <p>Quote by <asp:TextBox ID="tb_edit_quote_name" runat="server" /></p>
            <p>Publish date (dd/mm/yyyy) <asp:TextBox ID="tb_edit_publish_date" runat="server" />
                <asp:RequiredFieldValidator ID="val_publish_date" runat="server" ControlToValidate="tb_edit_publish_date" ErrorMessage="Please enter a publish date" Text="*" ValidationGroup="form_group" />
                <asp:CompareValidator ID="comp_val_publish_date" runat="server" ControlToValidate="tb_edit_publish_date" Operator="DataTypeCheck" Type="Date" ErrorMessage="The publish date must be a date (dd/mm/yyyy)" Text="*" ValidationGroup="form_group" /></p>
            <p>Retailer <asp:ListBox ID="lst_retailers" runat="server" Rows="1" DataValueField="ID" DataTextField="name" /></p>
            <p>
                <asp:Button ID="btn_edit_save" runat="server" Text="Save" ValidationGroup="form_group" />
                <asp:Button ID="btn_edit_revert" runat="server" Text="Revert" CausesValidation="false" />
                <asp:Button ID="btn_cancel_add" runat="server" Text="Cancel" CausesValidation="false" />
                <asp:Button ID="btn_edit_delete" runat="server" Text="Delete" CausesValidation="false" Visible="false" />
            </p>
        </asp:Panel>
        <div id="div_error_popup" style="visibility:hidden">
            <asp:Panel ID="pnl_form_feedback" runat="server">
                <asp:ValidationSummary ID="validation_summary_popup" runat="server" ValidationGroup="form_group" />
                <asp:LinkButton ID="lb_form_feedback_continue" runat="server" Text="Continue" CausesValidation="false" OnClientClick="document.getElementById('div_error_popup').style.visibility='hidden';return false;" />
            </asp:Panel>
        </div>
    </ContentTemplate>
</asp:UpdatePanel>
