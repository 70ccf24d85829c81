<%@ Control Inherits="Sydavia.audit_browser_v1" AutoEventWireup="false" %>
<asp:UpdatePanel ID="up_audit_browser" runat="server">
    <ContentTemplate>
        <asp:PlaceHolder ID="ph_no_browser_content" runat="server">
            <p>Choose a user and an item type to see their audit history.</p>
        </asp:PlaceHolder>
        <asp:PlaceHolder ID="ph_browser_content" runat="server" Visible="false">
            <asp:GridView ID="gv_audit_contents" runat="server" AutoGenerateColumns="false" AllowPaging="true" OnPageIndexChanging="OnPageIndexChanging">
                <Columns>
                    <asp:TemplateField HeaderText="When">
                        <ItemTemplate><asp:Label ID="lbl_audit_timestamp" runat="server" /></ItemTemplate>
                    </asp:TemplateField>
                    <asp:BoundField DataField="item_name" HeaderText="Item" />
                    <asp:BoundField DataField="user_id" HeaderText="User" />
                    <asp:TemplateField HeaderText="Before and after">
                        <ItemTemplate>
                            <asp:GridView ID="gv_data_comparison" runat="server" AutoGenerateColumns="true" OnRowDataBound="gv_data_comparison_RowDataBound" />
                        </ItemTemplate>
                    </asp:TemplateField>
                </Columns>
            </asp:GridView>
        </asp:PlaceHolder>
    </ContentTemplate>
</asp:UpdatePanel>
