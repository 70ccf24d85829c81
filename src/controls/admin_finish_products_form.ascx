<%@ Control Inherits="Sydavia.admin_finish_products_form" AutoEventWireup="false" %>
<asp:UpdatePanel ID="updatePanel_product_edit" runat="server">
    <ContentTemplate>
        <asp:Panel ID="pnl_range_feature_edit" runat="server">
            <asp:HiddenField ID="hf_native_lock_timestamp" runat="server" />
            <asp:Repeater ID="rpt_product_families" runat="server">
                <ItemTemplate>
                    <h3><asp:Literal ID="lit_product_family_name" runat="server" /></h3>
                    <asp:Repeater ID="rpt_ranges" runat="server">
                        <ItemTemplate>
                            <p><%# Eval("ranges_range_name") %> (<%# Eval("ranges_range_code") %>)</p>
                        </ItemTemplate>
                    </asp:Repeater>
                </ItemTemplate>
            </asp:Repeater>
            <p><asp:Button ID="btn_edit_finish_products_close" runat="server" Text="Close" CausesValidation="false" /></p>
        </asp:Panel>
    </ContentTemplate>
</asp:UpdatePanel>
