<%@ Page Inherits="Sydavia.range1" AutoEventWireup="false" MasterPageFile="~/main.Master" Title="Our Kitchens" %>
<asp:Content ContentPlaceHolderID="main_content" runat="server">
    <asp:HyperLink ID="hyp_back" runat="server" NavigateUrl="~/OurKitchens" Text="Back" /><asp:Label ID="lbl_back_link_text" runat="server" />
    <asp:Image ID="img_simply_sydavia_logo" runat="server" ImageUrl="~/images/simply-sydavia.png" />
    <h1><asp:Label ID="lbl_range_name" runat="server" /></h1>
    <div id="slider_1" style="height:400px; background-size:cover"></div>
    <p id="label"></p>
    <asp:UpdatePanel ID="up_retailer_info" runat="server">
        <ContentTemplate>
            <asp:Panel ID="pnl_range_info_description" runat="server">
                <asp:Literal ID="lit_range_description" runat="server" />
                <asp:BulletedList ID="bl_features" runat="server" DataTextField="feature_name" />
                <asp:Image ID="img_bespoke_painted" runat="server" ImageUrl="~/images/bespoke-painted.png" AlternateText="Bespoke painted" />
                <asp:Image ID="img_tailored_fit" runat="server" ImageUrl="~/images/tailored-fit.png" AlternateText="Tailored fit" />
            </asp:Panel>
            <asp:Panel ID="pnl_range_info_finish_types" runat="server">
                <h2>Finishes</h2>
                <asp:Panel ID="pnl_seasonal_finishes" runat="server">
                    <h3>Seasonal finishes</h3>
                    <asp:Repeater ID="rpt_seasonal_finishes" runat="server">
                        <ItemTemplate>
                            <div id="div_finish" runat="server"><asp:Image ID="img_finish_image" runat="server" /></div>
                            <asp:Label ID="lbl_finish_name" runat="server" />
                            <div id="div_stocked_finish" runat="server">Stocked</div>
                            <div id="div_new_finish" runat="server">New</div>
                        </ItemTemplate>
                    </asp:Repeater>
                </asp:Panel>
                <asp:Repeater ID="rpt_finish_types" runat="server">
                    <ItemTemplate>
                        <h3><asp:Literal ID="lit_finish_type_name" runat="server" /></h3>
                        <asp:Literal ID="lit_finish_type_description" runat="server" />
                        <asp:Repeater ID="rpt_finish_type_products" runat="server" OnItemDataBound="rpt_finish_type_products_ItemDataBound">
                            <ItemTemplate>
                                <div id="div_finish" runat="server"><asp:Image ID="img_finish_image" runat="server" /></div>
                                <asp:Label ID="lbl_finish_name" runat="server" />
                                <div id="div_stocked_finish" runat="server">Stocked</div>
                                <div id="div_new_finish" runat="server">New</div>
                            </ItemTemplate>
                        </asp:Repeater>
                    </ItemTemplate>
                </asp:Repeater>
            </asp:Panel>
            <asp:Panel ID="pnl_range_info_doors" runat="server">
                <h2>Doors</h2>
                <asp:Repeater ID="rpt_doors" runat="server">
                    <ItemTemplate><img id="img_door" runat="server" alt="" /><asp:Label ID="lbl_door_name" runat="server" /></ItemTemplate>
                    <FooterTemplate><asp:Label ID="lbl_doors_empty" runat="server" Visible="false" Text="There are no doors to show." /></FooterTemplate>
                </asp:Repeater>
            </asp:Panel>
            <asp:Panel ID="pnl_range_info_handles" runat="server">
                <h2>Handles</h2>
                <asp:Repeater ID="rpt_handles" runat="server">
                    <ItemTemplate><asp:Image ID="img_handle_image" runat="server" /><asp:Label ID="lbl_product_name" runat="server" /></ItemTemplate>
                </asp:Repeater>
            </asp:Panel>
        </ContentTemplate>
    </asp:UpdatePanel>
    <p><asp:LinkButton ID="lb_display_search" runat="server" /> <asp:Label ID="lbl_display_search_text" runat="server" /></p>
    <asp:Repeater ID="rpt_related_literature_document_types" runat="server">
        <ItemTemplate>
            <h3><asp:Literal ID="lit_related_literature_document_type_name" runat="server" /></h3>
            <asp:BulletedList ID="bl_literature" runat="server" DisplayMode="HyperLink" />
        </ItemTemplate>
    </asp:Repeater>
    <asp:Repeater ID="rpt_slider_slides" runat="server">
        <ItemTemplate><div id="div_slide_image_container" runat="server"><asp:Label ID="lbl_slide_caption" runat="server" /></div></ItemTemplate>
    </asp:Repeater>
</asp:Content>
