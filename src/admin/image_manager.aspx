<%@ Page Inherits="Sydavia.image_manager" AutoEventWireup="false" MasterPageFile="~/admin.Master" %>
<asp:Content ContentPlaceHolderID="cph_admin_body" runat="server">
    <h1>Image manager</h1>
    <asp:UpdatePanel ID="up_1" runat="server">
        <Triggers>
            <asp:PostBackTrigger ControlID="btn_upload" />
        </Triggers>
        <ContentTemplate>
            <p>Item name (folder) <asp:TextBox ID="tb_folder_name" runat="server" />
                <asp:CustomValidator ID="custom_val_folder_name" runat="server" Text="*" ValidationGroup="form_group" /></p>
            <p>Section <asp:ListBox ID="lst_image_types" runat="server" Rows="1">
                    <asp:ListItem Value="news">News</asp:ListItem>
                    <asp:ListItem Value="your_projects">Your projects</asp:ListItem>
                    <asp:ListItem Value="range_units">Range units</asp:ListItem>
                    <asp:ListItem Value="retailer_images">Retailer images</asp:ListItem>
                </asp:ListBox>
                <asp:RequiredFieldValidator ID="val_image_type" runat="server" ControlToValidate="lst_image_types" ErrorMessage="Please choose a section" Text="*" ValidationGroup="form_group" /></p>
            <p>Images <asp:FileUpload ID="fu_1" runat="server" multiple="multiple" />
                <asp:Button ID="btn_upload" runat="server" Text="Upload" ValidationGroup="form_group" /></p>
            <p><asp:Label ID="lbl_feedback" runat="server" /></p>
            <h2>News folders</h2>
            <asp:Repeater ID="rpt_news_folders" runat="server">
                <ItemTemplate>
                    <p><asp:Label ID="lbl_folder_name" runat="server" />
                        <asp:Button ID="btn_delete_news_folder" runat="server" Text="Delete" CausesValidation="false" OnClick="btn_delete_news_folder_Click" /></p>
                </ItemTemplate>
                <FooterTemplate>
                    <asp:Label ID="lbl_news_folders_empty" runat="server" Text="No news folders." Visible="false" />
                </FooterTemplate>
            </asp:Repeater>
            <h2>Your projects folders</h2>
            <asp:Repeater ID="rpt_your_projects_folders" runat="server">
                <ItemTemplate>
                    <p><asp:Label ID="lbl_folder_name" runat="server" />
                        <asp:Button ID="btn_delete_your_projects_folder" runat="server" Text="Delete" CausesValidation="false" OnClick="btn_delete_your_projects_folder_Click" /></p>
                </ItemTemplate>
                <FooterTemplate>
                    <asp:Label ID="lbl_your_projects_folders_empty" runat="server" Text="No your projects folders." Visible="false" />
                </FooterTemplate>
            </asp:Repeater>
            <h2>Range unit images</h2>
            <asp:Repeater ID="rpt_range_units_files" runat="server">
                <ItemTemplate>
                    <p><asp:Label ID="lbl_filename" runat="server" />
                        <asp:Button ID="btn_delete_range_units_file" runat="server" Text="Delete" CausesValidation="false" OnClick="btn_delete_range_units_file_Click" /></p>
                </ItemTemplate>
                <FooterTemplate>
                    <asp:Label ID="lbl_range_units_folder_empty" runat="server" Text="No range unit images." Visible="false" />
                </FooterTemplate>
            </asp:Repeater>
            <h2>Retailer images</h2>
            <asp:Repeater ID="rpt_retailer_image_files" runat="server">
                <ItemTemplate>
                    <p><asp:Label ID="lbl_filename" runat="server" />
                        <asp:Button ID="btn_delete_retailer_image_file" runat="server" Text="Delete" CausesValidation="false" OnClick="btn_delete_retailer_image_file_Click" /></p>
                </ItemTemplate>
                <FooterTemplate>
                    <asp:Label ID="lbl_retailer_images_folder_empty" runat="server" Text="No retailer images." Visible="false" />
                </FooterTemplate>
            </asp:Repeater>
            <div id="div_error_popup" style="visibility:hidden">
                <asp:Panel ID="pnl_form_feedback" runat="server">
                    <asp:ValidationSummary ID="validation_summary_popup" runat="server" ValidationGroup="form_group" />
                    <asp:LinkButton ID="lb_form_feedback_continue" runat="server" Text="Continue" CausesValidation="false" OnClientClick="document.getElementById('div_error_popup').style.visibility='hidden';return false;" />
                </asp:Panel>
            </div>
        </ContentTemplate>
    </asp:UpdatePanel>
</asp:Content>
