<%@ Page Inherits="Sydavia.documents" AutoEventWireup="false" MasterPageFile="~/admin.Master" %>
<asp:Content ContentPlaceHolderID="cph_admin_body" runat="server">
    <h1>Literature library</h1>
    <p><asp:Label ID="lbl_feedback" runat="server" /></p>
    <asp:PlaceHolder ID="ph_add_form" runat="server">
        <h2>Add a document</h2>
        <p>PDF and preview image (JPG, optional) <asp:FileUpload ID="fu_1" runat="server" multiple="multiple" />
            <asp:CustomValidator ID="custom_val_files" runat="server" Text="*" ValidationGroup="form_group" /></p>
        <p>Title <asp:TextBox ID="tb_title" runat="server" />
            <asp:CustomValidator ID="custom_val_title" runat="server" Text="*" ValidationGroup="form_group" /></p>
        <p>File date <asp:TextBox ID="tb_file_date" runat="server" />
            <asp:CustomValidator ID="custom_val_file_date" runat="server" Text="*" ValidationGroup="form_group" /></p>
        <asp:UpdatePanel ID="up_for_auto_postbacks" runat="server">
            <ContentTemplate>
                <p>Product family <asp:ListBox ID="lst_product_family" runat="server" Rows="1" AutoPostBack="true" />
                    <asp:CustomValidator ID="custom_val_product_family" runat="server" Text="*" ValidationGroup="form_group" /></p>
                <p>Collection <asp:ListBox ID="lst_collections" runat="server" Rows="1" AutoPostBack="true" />
                    <asp:CustomValidator ID="custom_val_collection" runat="server" Text="*" ValidationGroup="form_group" /></p>
                <p>Range <asp:ListBox ID="lst_ranges" runat="server" Rows="1" />
                    <asp:CustomValidator ID="custom_val_range" runat="server" Text="*" ValidationGroup="form_group" /></p>
            </ContentTemplate>
        </asp:UpdatePanel>
        <p><asp:CheckBox ID="cb_image_library" runat="server" Text="Image library" />
            <asp:CheckBox ID="cb_order_online" runat="server" Text="Order online" />
            <asp:CheckBox ID="cb_sydavia" runat="server" Text="Sydavia" />
            <asp:CheckBox ID="cb_kitchen_makers" runat="server" Text="Kitchen makers" />
            <asp:CheckBox ID="cb_oblavik" runat="server" Text="Oblavik" /></p>
        <asp:UpdatePanel ID="up_add_form_document_options" runat="server">
            <ContentTemplate>
                <p>Document type <asp:ListBox ID="lst_document_type" runat="server" Rows="1" AutoPostBack="true" />
                    <asp:CustomValidator ID="custom_val_document_type" runat="server" Text="*" ValidationGroup="form_group" /></p>
                <asp:PlaceHolder ID="ph_document_category" runat="server">
                    <p>Category <asp:ListBox ID="lst_document_category" runat="server" Rows="1" />
                        <asp:CustomValidator ID="custom_val_document_category" runat="server" Text="*" ValidationGroup="form_group" /></p>
                </asp:PlaceHolder>
            </ContentTemplate>
        </asp:UpdatePanel>
        <p><asp:CheckBox ID="cb_sydavia_premium" runat="server" Text="Sydavia premium" /></p>
        <p><asp:Button ID="btn_upload" runat="server" Text="Upload" ValidationGroup="form_group" />
            <asp:Button ID="btn_add_cancel" runat="server" Text="Cancel" CausesValidation="false" /></p>
    </asp:PlaceHolder>
    <asp:PlaceHolder ID="ph_edit_form" runat="server">
        <h2>Edit a document</h2>
        <p><asp:Image ID="img_preview_edit" runat="server" /></p>
        <p>Title <asp:TextBox ID="tb_title_edit" runat="server" />
            <asp:CustomValidator ID="custom_val_title_edit" runat="server" Text="*" ValidationGroup="form_group_edit" /></p>
        <p>File date <asp:TextBox ID="tb_file_date_edit" runat="server" />
            <asp:CustomValidator ID="custom_val_file_date_edit" runat="server" Text="*" ValidationGroup="form_group_edit" /></p>
        <asp:UpdatePanel ID="UpdatePanel1" runat="server">
            <ContentTemplate>
                <p>Product family <asp:ListBox ID="lst_product_family_edit" runat="server" Rows="1" AutoPostBack="true" />
                    <asp:CustomValidator ID="custom_val_product_family_edit" runat="server" Text="*" ValidationGroup="form_group_edit" /></p>
                <p>Collection <asp:ListBox ID="lst_collections_edit" runat="server" Rows="1" AutoPostBack="true" />
                    <asp:CustomValidator ID="custom_val_collection_edit" runat="server" Text="*" ValidationGroup="form_group_edit" /></p>
                <p>Range <asp:ListBox ID="lst_ranges_edit" runat="server" Rows="1" />
                    <asp:CustomValidator ID="custom_val_range_edit" runat="server" Text="*" ValidationGroup="form_group_edit" /></p>
            </ContentTemplate>
        </asp:UpdatePanel>
        <p><asp:CheckBox ID="cb_image_library_edit" runat="server" Text="Image library" />
            <asp:CheckBox ID="cb_order_online_edit" runat="server" Text="Order online" />
            <asp:CheckBox ID="cb_sydavia_edit" runat="server" Text="Sydavia" />
            <asp:CheckBox ID="cb_kitchen_makers_edit" runat="server" Text="Kitchen makers" />
            <asp:CheckBox ID="cb_oblavik_edit" runat="server" Text="Oblavik" /></p>
        <asp:UpdatePanel ID="up_edit_form_document_options" runat="server">
            <ContentTemplate>
                <p>Document type <asp:ListBox ID="lst_document_type_edit" runat="server" Rows="1" AutoPostBack="true" />
                    <asp:CustomValidator ID="custom_val_document_type_edit" runat="server" Text="*" ValidationGroup="form_group_edit" /></p>
                <asp:PlaceHolder ID="ph_edit_document_category" runat="server">
                    <p>Category <asp:ListBox ID="lst_document_category_edit" runat="server" Rows="1" />
                        <asp:CustomValidator ID="custom_val_document_category_edit" runat="server" Text="*" ValidationGroup="form_group_edit" /></p>
                </asp:PlaceHolder>
            </ContentTemplate>
        </asp:UpdatePanel>
        <p><asp:CheckBox ID="cb_sydavia_premium_edit" runat="server" Text="Sydavia premium" /></p>
        <p><asp:Button ID="btn_edit_save" runat="server" Text="Save" ValidationGroup="form_group_edit" />
            <asp:Button ID="btn_edit_cancel" runat="server" Text="Cancel" CausesValidation="false" /></p>
    </asp:PlaceHolder>
    <asp:PlaceHolder ID="ph_existing_documents" runat="server">
        <p><asp:Button ID="btn_mode_add" runat="server" Text="Add a document" CausesValidation="false" /></p>
        <asp:Repeater ID="rpt_existing_documents" runat="server">
            <ItemTemplate>
                <p><asp:Image ID="img_preview" runat="server" />
                    <asp:Label ID="lbl_title" runat="server" /> <asp:Label ID="lbl_pdf_original_filename" runat="server" />
                    <asp:Label ID="lbl_pdf_file_date" runat="server" /> <asp:Label ID="lbl_product_family" runat="server" />
                    <asp:Label ID="lbl_show_on_site" runat="server" /> <asp:Label ID="lbl_sydavia_premium" runat="server" />
                    <asp:Button ID="btn_image_up" runat="server" Text="Up" CausesValidation="false" OnClick="btn_image_up_Click" />
                    <asp:Button ID="btn_image_down" runat="server" Text="Down" CausesValidation="false" OnClick="btn_image_down_Click" />
                    <asp:Button ID="btn_edit_document" runat="server" Text="Edit" CausesValidation="false" OnClick="btn_edit_document_Click" />
                    <asp:Button ID="btn_delete_document" runat="server" Text="Delete" CausesValidation="false" OnClick="btn_delete_document_Click" /></p>
            </ItemTemplate>
            <FooterTemplate>
                <asp:Label ID="lbl_existing_documents_empty" runat="server" Text="No documents." Visible="false" />
            </FooterTemplate>
        </asp:Repeater>
    </asp:PlaceHolder>
    <div id="div_error_popup" style="visibility:hidden">
        <asp:Panel ID="pnl_form_feedback" runat="server">
            <asp:ValidationSummary ID="validation_summary_popup" runat="server" ValidationGroup="form_group" />
            <asp:ValidationSummary ID="validation_summary_popup_edit" runat="server" ValidationGroup="form_group_edit" />
            <asp:LinkButton ID="lb_form_feedback_continue" runat="server" Text="Continue" CausesValidation="false" OnClientClick="document.getElementById('div_error_popup').style.visibility='hidden';return false;" />
        </asp:Panel>
    </div>
    <asp:Panel ID="pnl_confirm_delete" runat="server" Visible="false">
        <p>Delete <asp:Label ID="lbl_confirm_delete_title" runat="server" /> (<asp:Label ID="lbl_confirm_delete_pdf_original_filename" runat="server" />)?</p>
        <asp:Button ID="btn_confirm_delete" runat="server" Text="Delete" CausesValidation="false" />
        <asp:Button ID="btn_confirm_delete_cancel" runat="server" Text="Cancel" CausesValidation="false" />
    </asp:Panel>
</asp:Content>
