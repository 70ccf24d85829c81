<%@ Page Inherits="Sydavia.competition" AutoEventWireup="false" MasterPageFile="~/main.Master" Title="Competition" %>
<asp:Content ContentPlaceHolderID="main_content" runat="server">
    <h1>Kitchen of the Season <asp:Label ID="lbl_season_name" runat="server" /></h1>
    <div id="div_project_image_container_1" runat="server" class="project_square"><asp:Label ID="lbl_project_title_1" runat="server" /></div>
    <div id="div_project_image_container_2" runat="server" class="project_square"><asp:Label ID="lbl_project_title_2" runat="server" /></div>
    <div id="div_project_image_container_3" runat="server" class="project_square"><asp:Label ID="lbl_project_title_3" runat="server" /></div>
    <div id="div_vote_buttons" runat="server">
        <asp:Button ID="btn_vote_for_kitchen_1" runat="server" Text="Vote" />
        <asp:Button ID="btn_vote_for_kitchen_2" runat="server" Text="Vote" />
        <asp:Button ID="btn_vote_for_kitchen_3" runat="server" Text="Vote" />
    </div>
    <div id="div_vote_totals" runat="server">
        <div id="div_result_1" runat="server"><asp:Label ID="lbl_votes_to_date_1" runat="server" /></div>
        <div id="div_result_2" runat="server"><asp:Label ID="lbl_votes_to_date_2" runat="server" /></div>
        <div id="div_result_3" runat="server"><asp:Label ID="lbl_votes_to_date_3" runat="server" /></div>
    </div>
</asp:Content>
