<%@ Page Inherits="Sydavia.documents1" AutoEventWireup="false" MasterPageFile="~/main.Master" Title="Literature" %>
<asp:Content ContentPlaceHolderID="main_content" runat="server">
    <h1>Literature</h1>
    <asp:Repeater ID="rpt_literature" runat="server">
        <ItemTemplate>
            <asp:HyperLink ID="hyp_square" runat="server"><div id="div_image_container" runat="server"></div><asp:Label ID="lbl_image_title" runat="server" /></asp:HyperLink>
        </ItemTemplate>
        <FooterTemplate><asp:Label ID="lbl_literature_empty" runat="server" Visible="false" Text="No literature is available at the moment." /></FooterTemplate>
    </asp:Repeater>
    <h2>Request a printed brochure</h2>
    <asp:UpdatePanel ID="up_brochure_form" runat="server">
        <ContentTemplate>
            <asp:Panel ID="pnl_form" runat="server">
                <asp:PlaceHolder ID="ph_brochure_form" runat="server">
                    <asp:HiddenField ID="hf_literature" runat="server" />
                    <p>Title <asp:ListBox ID="lst_title" runat="server" Rows="1">
                        <asp:ListItem Value="0" Text="Please select" />
                        <asp:ListItem Text="Mr" />
                        <asp:ListItem Text="Mrs" />
                        <asp:ListItem Text="Miss" />
                        <asp:ListItem Text="Ms" />
                        <asp:ListItem Text="Dr" />
                    </asp:ListBox>
                    <asp:RequiredFieldValidator ID="val_title" runat="server" ControlToValidate="lst_title" InitialValue="0" ErrorMessage="Please select your title." Text="*" ValidationGroup="form_group" /></p>
                    <p>First name <asp:TextBox ID="tb_first_name" runat="server" /></p>
                    <p>Last name <asp:TextBox ID="tb_last_name" runat="server" />
                    <asp:RequiredFieldValidator ID="val_last_name" runat="server" ControlToValidate="tb_last_name" ErrorMessage="Please enter your last name." Text="*" ValidationGroup="form_group" /></p>
                    <p>E-mail address <asp:TextBox ID="tb_email_address" runat="server" />
                    <asp:RegularExpressionValidator ID="val_regex_email" runat="server" ControlToValidate="tb_email_address" ValidationExpression="\w+([-+.']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*" ErrorMessage="Please enter a valid e-mail address." Text="*" ValidationGroup="form_group" /></p>
                    <p>Address <asp:TextBox ID="tb_address_1" runat="server" />
                    <asp:RequiredFieldValidator ID="val_address_1" runat="server" ControlToValidate="tb_address_1" ErrorMessage="Please enter your address." Text="*" ValidationGroup="form_group" /></p>
                    <p><asp:TextBox ID="tb_address_2" runat="server" /></p>
                    <p><asp:TextBox ID="tb_address_3" runat="server" /></p>
                    <p>Town / city <asp:TextBox ID="tb_city_town" runat="server" />
                    <asp:RequiredFieldValidator ID="val_city_town" runat="server" ControlToValidate="tb_city_town" ErrorMessage="Please enter your town or city." Text="*" ValidationGroup="form_group" /></p>
                    <p>County <asp:TextBox ID="tb_county" runat="server" /></p>
                    <p>Postcode <asp:TextBox ID="tb_postcode" runat="server" />
                    <asp:RequiredFieldValidator ID="val_postcode" runat="server" ControlToValidate="tb_postcode" ErrorMessage="Please enter your postcode." Text="*" ValidationGroup="form_group" /></p>
                    <p><asp:CheckBox ID="cb_info" runat="server" Text="Tick here if you do not wish to receive further information by e-mail or post" /></p>
                    <asp:Button ID="btn_submit" runat="server" Text="Send" ValidationGroup="form_group" />
                </asp:PlaceHolder>
                <asp:PlaceHolder ID="ph_brochure_form_confirmation" runat="server">
                    <p>Thank you, your brochure is on its way.</p>
                    <asp:PlaceHolder ID="ph_brochure_form_confirmation_find_retailer_link" runat="server">
                        <p><asp:LinkButton ID="lb_nearest_retailer" runat="server" CausesValidation="false" Text="Find your nearest retailer" /></p>
                    </asp:PlaceHolder>
                </asp:PlaceHolder>
            </asp:Panel>
            <div id="div_error_popup" style="visibility:hidden">
                <asp:Panel ID="pnl_form_feedback" runat="server">
                    <asp:ValidationSummary ID="validation_summary_popup" runat="server" ValidationGroup="form_group" />
                    <asp:LinkButton ID="lb_form_feedback_continue" runat="server" CausesValidation="false" Text="Continue" OnClientClick="document.getElementById('div_error_popup').style.visibility='hidden'; return false;" />
                </asp:Panel>
            </div>
        </ContentTemplate>
    </asp:UpdatePanel>
</asp:Content>
