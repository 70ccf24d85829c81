<%@ Control Inherits="Sydavia.admin_your_project_form" AutoEventWireup="false" %>
<asp:UpdatePanel ID="updatePanel_range_edit" runat="server">
    <ContentTemplate>
        <asp:Panel ID="pnl_edit" runat="server">
            <asp:HiddenField ID="hf_native_lock_timestamp" runat="server" />
            <asp:PlaceHolder ID="ph_edit_redundant_record" runat="server" Visible="false"><p>This project is archived.</p></asp:PlaceHolder>
            <p><asp:CheckBox ID="cb_edit_project_active" runat="server" Text="Active" /></p>
            <p>Project type <asp:ListBox ID="lst_project_types" runat="server" Rows="1">
                    <asp:ListItem Value="0">Please choose …</asp:ListItem>
                    <asp:ListItem Value="1">Your Kitchens</asp:ListItem>
                    <asp:ListItem Value="2">Your Bathrooms</asp:ListItem>
                </asp:ListBox>
                <asp:RequiredFieldValidator ID="val_project_type" runat="server" ControlToValidate="lst_project_types" InitialValue="0" ErrorMessage="Please choose a project type" Text="*" ValidationGroup="form_group" /></p>
            <p>Retailer <asp:ListBox ID="lst_retailers" runat="server" Rows="1" />
                <asp:RequiredFieldValidator ID="val_retailer" runat="server" ControlToValidate="lst_retailers" InitialValue="0" ErrorMessage="Please choose a retailer" Text="*" ValidationGroup="form_group" /></p>
            <p>Brief <asp:TextBox ID="tb_edit_project_brief" runat="server" TextMode="MultiLine" /></p>
            <p>Project date (dd/mm/yyyy) <asp:TextBox ID="tb_edit_project_date" runat="server" />
                <asp:CompareValidator ID="CompareValidator1" runat="server" ControlToValidate="tb_edit_project_date" Operator="DataTypeCheck" Type="Date" ErrorMessage="The project date must be a date (dd/mm/yyyy)" Text="*" ValidationGroup="form_group" /></p>
            <p>
                <asp:Button ID="btn_edit_project_save" runat="server" Text="Save" ValidationGroup="form_group" />
                <asp:Button ID="btn_edit_project_revert" runat="server" Text="Revert" CausesValidation="false" />
                <asp:Button ID="btn_cancel_add" runat="server" Text="Cancel" CausesValidation="false" />
                <asp:Button ID="btn_edit_project_delete" runat="server" Text="Delete" CausesValidation="false" Visible="false" />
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
