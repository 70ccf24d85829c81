<%@ Control Inherits="Sydavia.admin_your_project_fb_post_form" AutoEventWireup="false" %>
<asp:UpdatePanel ID="updatePanel_edit" runat="server">
    <ContentTemplate>
        <asp:Panel ID="pnl_edit" runat="server">
            <asp:Button ID="btn_hidden_redirect" runat="server" Text="Facebook login" CausesValidation="false" style="display:none" />
            <asp:HiddenField ID="hf_a_t" runat="server" />
            <p>Posting to Facebook <span id="fb_current_name"></span>
                <asp:LinkButton ID="lb_facebook_logout" runat="server" Text="Log out of Facebook" CausesValidation="false" OnClientClick="fb_logout(); return false;" /></p>
            <asp:HiddenField ID="hf_native_lock_timestamp" runat="server" />
            <p>Name <asp:TextBox ID="tb_your_kitchen_fb_post_name" runat="server" />
                <asp:RequiredFieldValidator ID="val_your_kitchen_fb_post_name" runat="server" ControlToValidate="tb_your_kitchen_fb_post_name" ErrorMessage="Please enter a name" Text="*" ValidationGroup="form_group" /></p>
            <p>Description <asp:TextBox ID="tb_your_kitchen_fb_post_description" runat="server" TextMode="MultiLine" /></p>
            <p>Image <asp:ListBox ID="lst_images" runat="server" Rows="1" />
                <asp:RequiredFieldValidator ID="val_your_kitchen_image" runat="server" ControlToValidate="lst_images" InitialValue="0" ErrorMessage="Please choose an image" Text="*" ValidationGroup="form_group" />
                <asp:CustomValidator ID="custom_val_facebook_error" runat="server" Text="*" ValidationGroup="form_group" /></p>
            <p><asp:Button ID="btn_post" runat="server" Text="Post to Facebook" ValidationGroup="form_group" /></p>
            <asp:Repeater ID="rpt_historical_posts" runat="server">
                <ItemTemplate>
                    <p><asp:Label ID="lbl_post_date" runat="server" /> <asp:Label ID="lbl_name" runat="server" /> <asp:Label ID="lbl_description" runat="server" />
                        <asp:Label ID="lbl_link" runat="server" /> <asp:Label ID="lbl_image" runat="server" /></p>
                </ItemTemplate>
                <FooterTemplate>
                    <asp:Label ID="lbl_posts_empty" runat="server" Text="Not posted yet." Visible="false" />
                </FooterTemplate>
            </asp:Repeater>
            <p><asp:Button ID="btn_your_kitchen_fb_post_close" runat="server" Text="Close" CausesValidation="false" /></p>
        </asp:Panel>
        <div id="div_error_popup" style="visibility:hidden">
            <asp:Panel ID="pnl_form_feedback" runat="server">
                <asp:ValidationSummary ID="validation_summary_popup" runat="server" ValidationGroup="form_group" />
                <asp:LinkButton ID="lb_form_feedback_continue" runat="server" Text="Continue" CausesValidation="false" OnClientClick="document.getElementById('div_error_popup').style.visibility='hidden';return false;" />
            </asp:Panel>
        </div>
    </ContentTemplate>
</asp:UpdatePanel>
