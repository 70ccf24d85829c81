<%@ Control Inherits="Sydavia.admin_retailer_form" AutoEventWireup="false" %>
<asp:UpdatePanel ID="updatePanel_collection_edit" runat="server">
    <ContentTemplate>
        <asp:Panel ID="pnl_retailer_edit" runat="server">
            <asp:HiddenField ID="hf_native_lock_timestamp" runat="server" />
            <p>Details request <asp:Label ID="lbl_update_request_status" runat="server" />
                <asp:Button ID="btn_launch_email_update_send" runat="server" Text="Send details e-mail" CausesValidation="false" /></p>
            <p>Last update <asp:Label ID="lbl_last_update_type" runat="server" /></p>
            <p><asp:CheckBox ID="cb_edit_retailer_active" runat="server" Text="Active" /></p>
            <p>Name <asp:TextBox ID="tb_edit_retailer_name" runat="server" />
                <asp:RequiredFieldValidator ID="val_retailer_name" runat="server" ControlToValidate="tb_edit_retailer_name" ErrorMessage="Please enter a name" Text="*" ValidationGroup="form_group" />
                <asp:CustomValidator ID="custom_val_retailer_name" runat="server" Text="*" ValidationGroup="form_group" /></p>
            <p>Trading name <asp:TextBox ID="tb_edit_retailer_trading_name" runat="server" /></p>
            <p>Account number <asp:TextBox ID="tb_edit_retailer_account_number" runat="server" />
                <asp:RequiredFieldValidator ID="val_account_number" runat="server" ControlToValidate="tb_edit_retailer_account_number" ErrorMessage="Please enter an account number" Text="*" ValidationGroup="form_group" /></p>
            <p>Address <asp:TextBox ID="tb_edit_retailer_address_1" runat="server" />
                <asp:TextBox ID="tb_edit_retailer_address_2" runat="server" />
                <asp:TextBox ID="tb_edit_retailer_address_3" runat="server" />
                <asp:TextBox ID="tb_edit_retailer_address_4" runat="server" /></p>
            <p>Postcode <asp:TextBox ID="tb_edit_retailer_postcode" runat="server" />
                <asp:CustomValidator ID="custom_val_postcode" runat="server" Text="*" ValidationGroup="form_group" /></p>
            <p>Country <asp:ListBox ID="lst_edit_retailer_country" runat="server" Rows="1">
                    <asp:ListItem Value="0" Text="Please choose …" />
                    <asp:ListItem Value="UK_1" Text="UK" />
                    <asp:ListItem Value="UK_2" Text="Northern Ireland" />
                    <asp:ListItem Value="UK_3" Text="Scotland" />
                    <asp:ListItem Value="UK_4" Text="Isle Of Man" />
                    <asp:ListItem Value="IE_1" Text="Eire" />
                    <asp:ListItem Value="IE_2" Text="Southern Ireland" />
                    <asp:ListItem Value="FR_1" Text="France" />
                </asp:ListBox></p>
            <p>Longitude <asp:TextBox ID="tb_edit_retailer_longitude" runat="server" />
                <asp:CompareValidator ID="val_type_longitude" runat="server" ControlToValidate="tb_edit_retailer_longitude" Operator="DataTypeCheck" Type="Double" ErrorMessage="Please enter the longitude as a number" Text="*" ValidationGroup="form_group" />
                Latitude <asp:TextBox ID="tb_edit_retailer_latitude" runat="server" />
                <asp:CompareValidator ID="val_type_latitude" runat="server" ControlToValidate="tb_edit_retailer_latitude" Operator="DataTypeCheck" Type="Double" ErrorMessage="Please enter the latitude as a number" Text="*" ValidationGroup="form_group" /></p>
            <p>County <asp:TextBox ID="tb_edit_retailer_location" runat="server" />
                Town <asp:TextBox ID="tb_edit_retailer_location_city" runat="server" /></p>
            <p>Web address <asp:TextBox ID="tb_edit_retailer_web_address" runat="server" /></p>
            <p>E-mail <asp:TextBox ID="tb_edit_retailer_email" runat="server" />
                <asp:RegularExpressionValidator ID="val_regex_email" runat="server" ControlToValidate="tb_edit_retailer_email" ValidationExpression="\w+([-+.']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*" ErrorMessage="Please enter a valid e-mail address" Text="*" ValidationGroup="form_group" /></p>
            <p>Telephone <asp:TextBox ID="tb_edit_retailer_telephone" runat="server" /></p>
            <p>Description <asp:TextBox ID="tb_edit_retailer_description" runat="server" TextMode="MultiLine" /></p>
            <p>Opening hours Mon <asp:TextBox ID="tb_edit_retailer_hours_Mon" runat="server" />
                Tue <asp:TextBox ID="tb_edit_retailer_hours_Tue" runat="server" />
                Wed <asp:TextBox ID="tb_edit_retailer_hours_Wed" runat="server" />
                Thu <asp:TextBox ID="tb_edit_retailer_hours_Thur" runat="server" />
                Fri <asp:TextBox ID="tb_edit_retailer_hours_Fri" runat="server" />
                Sat <asp:TextBox ID="tb_edit_retailer_hours_Sat" runat="server" />
                Sun <asp:TextBox ID="tb_edit_retailer_hours_Sun" runat="server" /></p>
            <p>Image <asp:ListBox ID="lst_image_filename" runat="server" Rows="1" /></p>
            <p>Premium <asp:ListBox ID="lst_edit_retailer_sydavia_premium" runat="server" Rows="1">
                    <asp:ListItem Value="1" Text="Yes" />
                    <asp:ListItem Value="0" Text="No" />
                </asp:ListBox>
                Fifty percent displays <asp:ListBox ID="lst_edit_fifty_percent_displays" runat="server" Rows="1">
                    <asp:ListItem Value="1" Text="Yes" />
                    <asp:ListItem Value="0" Text="No" />
                </asp:ListBox></p>
            <p>Sydavia retailer <asp:ListBox ID="lst_edit_retailer_sydavia_retailer" runat="server" Rows="1">
                    <asp:ListItem Value="1" Text="Yes" />
                    <asp:ListItem Value="0" Text="No" />
                    <asp:ListItem Value="2" Text="Prospective" />
                </asp:ListBox>
                KM retailer <asp:ListBox ID="lst_edit_retailer_km_retailer" runat="server" Rows="1">
                    <asp:ListItem Value="1" Text="Yes" />
                    <asp:ListItem Value="0" Text="No" />
                    <asp:ListItem Value="2" Text="Prospective" />
                </asp:ListBox>
                Oblavik retailer <asp:ListBox ID="lst_edit_retailer_oblavik_retailer" runat="server" Rows="1">
                    <asp:ListItem Value="1" Text="Yes" />
                    <asp:ListItem Value="0" Text="No" />
                    <asp:ListItem Value="2" Text="Prospective" />
                </asp:ListBox></p>
            <p>
                <asp:Button ID="btn_edit_retailer_save" runat="server" Text="Save" ValidationGroup="form_group" />
                <asp:Button ID="btn_edit_retailer_revert" runat="server" Text="Revert" CausesValidation="false" />
                <asp:Button ID="btn_cancel_add" runat="server" Text="Cancel" CausesValidation="false" />
                <asp:Button ID="btn_edit_retailer_delete" runat="server" Text="Delete" CausesValidation="false" Visible="false" />
            </p>
        </asp:Panel>
        <asp:Panel ID="pnl_confirm_delete_retailer" runat="server" Visible="false">
            <p>Delete <asp:Literal ID="lit_confirm_delete_retailer_name" runat="server" /> with its displays, permissions and users?</p>
            <asp:Button ID="btn_confirm_delete" runat="server" Text="Delete" CausesValidation="false" />
            <asp:Button ID="btn_cancel_delete" runat="server" Text="Cancel" CausesValidation="false" />
        </asp:Panel>
        <asp:Panel ID="pnl_send_update_email_popup" runat="server" Visible="false">
            <p>Send the details e-mail to <asp:TextBox ID="tb_update_details_email_recipient" runat="server" />
                <asp:RequiredFieldValidator ID="val_email" runat="server" ControlToValidate="tb_update_details_email_recipient" ErrorMessage="Please enter an e-mail address" Text="*" ValidationGroup="update_email_group" />
                <asp:RegularExpressionValidator ID="regex_email" runat="server" ControlToValidate="tb_update_details_email_recipient" ValidationExpression="\w+([-+.']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*" ErrorMessage="Please enter a valid e-mail address" Text="*" ValidationGroup="update_email_group" /></p>
            <asp:Button ID="btn_update_details_email_send" runat="server" Text="Send" ValidationGroup="update_email_group" />
            <asp:Button ID="btn_update_details_email_cancel" runat="server" Text="Cancel" CausesValidation="false" />
        </asp:Panel>
        <div id="div_error_popup" style="visibility:hidden">
            <asp:Panel ID="pnl_form_feedback" runat="server">
                <asp:ValidationSummary ID="validation_summary_popup" runat="server" ValidationGroup="form_group" />
                <asp:ValidationSummary ID="validation_summary_popup_update_email_sender" runat="server" ValidationGroup="update_email_group" />
                <asp:LinkButton ID="lb_form_feedback_continue" runat="server" Text="Continue" CausesValidation="false" OnClientClick="document.getElementById('div_error_popup').style.visibility='hidden';return false;" />
            </asp:Panel>
        </div>
    </ContentTemplate>
</asp:UpdatePanel>
