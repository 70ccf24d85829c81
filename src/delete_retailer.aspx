<%@ Page Inherits="Sydavia.delete_retailer" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head><title>Delete retailers</title></head>
<body>
    <form id="form1" runat="server">
        <asp:ScriptManager ID="sm_1" runat="server" />
        <asp:UpdatePanel ID="up_main" runat="server">
            <ContentTemplate>
                <table>
                    <asp:Repeater ID="rpt_retailers" runat="server">
                        <ItemTemplate>
                            <tr>
                                <td><asp:Literal ID="lit_id" runat="server" /></td>
                                <td><asp:Literal ID="lit_sydavia_id" runat="server" /></td>
                                <td><asp:Literal ID="lit_name" runat="server" /></td>
                                <td><asp:Literal ID="lit_trading_name" runat="server" /></td>
                                <td><asp:Literal ID="lit_account_number" runat="server" /></td>
                                <td><asp:Literal ID="lit_postcode" runat="server" /></td>
                                <td><asp:Button ID="btn_delete_retailer" runat="server" Text="Delete" OnClick="btn_delete_retailer_Click" /></td>
                            </tr>
                        </ItemTemplate>
                    </asp:Repeater>
                </table>
                <asp:Panel ID="pnl_confirm_delete_popup" runat="server" Visible="false">
                    <asp:Panel ID="pnl_form_feedback" runat="server">
                        <p>Delete retailer <asp:Literal ID="lit_id" runat="server" /> (Sydavia id <asp:Literal ID="lit_sydavia_id" runat="server" />):
                            <asp:Literal ID="lit_name" runat="server" />, <asp:Literal ID="lit_trading_name" runat="server" />,
                            account <asp:Literal ID="lit_account_number" runat="server" />, <asp:Literal ID="lit_postcode" runat="server" />?</p>
                        <p>Displays deleted: <asp:Literal ID="lit_retailer_displays_count" runat="server" /><br>
                            Users deleted: <asp:Literal ID="lit_retailer_user_count" runat="server" /><br>
                            Your projects archived: <asp:Literal ID="lit_your_projects_count" runat="server" /><br>
                            Projects of the season archived: <asp:Literal ID="lit_projects_of_the_season_count" runat="server" /><br>
                            News items archived: <asp:Literal ID="lit_news_items_count" runat="server" /></p>
                    </asp:Panel>
                    <asp:Button ID="btn_confirm_delete" runat="server" Text="Delete" />
                    <asp:Button ID="btn_cancel_delete_confirmation" runat="server" Text="Cancel" OnClientClick="this.parentNode.style.display='none';return false;" />
                </asp:Panel>
                <asp:Panel ID="pnl_delete_results" runat="server" Visible="false">
                    <asp:Panel ID="pnl_delete_results_content" runat="server">
                        <asp:PlaceHolder ID="ph_delete_successful" runat="server">
                            <p>Retailer <asp:Literal ID="lit_retailer_id_delete_successful" runat="server" /> has been deleted.</p>
                        </asp:PlaceHolder>
                        <asp:PlaceHolder ID="ph_delete_failed" runat="server">
                            <p>Retailer <asp:Literal ID="lit_retailer_id_delete_failed" runat="server" /> was not deleted.</p>
                            <asp:Literal ID="lit_failed_description" runat="server" />
                        </asp:PlaceHolder>
                    </asp:Panel>
                    <asp:Button ID="btn_results_close" runat="server" Text="Close" OnClientClick="this.parentNode.style.display='none';return false;" />
                </asp:Panel>
            </ContentTemplate>
        </asp:UpdatePanel>
    </form>
</body>
</html>
