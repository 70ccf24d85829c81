<%@ Control Inherits="Sydavia.list_v2" AutoEventWireup="false" %>
<asp:UpdatePanel ID="updatePanel_list_v2" runat="server">
    <ContentTemplate>
        <asp:HiddenField ID="hf_list_scroll_position" runat="server" />
        <asp:Label ID="lbl_error" runat="server" />
        <asp:Button ID="btn_list_item_add" runat="server" CausesValidation="false" />
        <div class="list_index">
        <input type="submit" id="index_1" runat="server" value="?" onclick="var t=document.getElementById('1');if(t)t.scrollIntoView();return false;" />
        <input type="submit" id="index_0" runat="server" value="0-9" onclick="var t=document.getElementById('0');if(t)t.scrollIntoView();return false;" />
        <input type="submit" id="index_A" runat="server" value="A" onclick="var t=document.getElementById('a');if(t)t.scrollIntoView();return false;" />
        <input type="submit" id="index_B" runat="server" value="B" onclick="var t=document.getElementById('b');if(t)t.scrollIntoView();return false;" />
        <input type="submit" id="index_C" runat="server" value="C" onclick="var t=document.getElementById('c');if(t)t.scrollIntoView();return false;" />
        <input type="submit" id="index_D" runat="server" value="D" onclick="var t=document.getElementById('d');if(t)t.scrollIntoView();return false;" />
        <input type="submit" id="index_E" runat="server" value="E" onclick="var t=document.getElementById('e');if(t)t.scrollIntoView();return false;" />
        <input type="submit" id="index_F" runat="server" value="F" onclick="var t=document.getElementById('f');if(t)t.scrollIntoView();return false;" />
        <input type="submit" id="index_G" runat="server" value="G" onclick="var t=document.getElementById('g');if(t)t.scrollIntoView();return false;" />
        <input type="submit" id="index_H" runat="server" value="H" onclick="var t=document.getElementById('h');if(t)t.scrollIntoView();return false;" />
        <input type="submit" id="index_I" runat="server" value="I" onclick="var t=document.getElementById('i');if(t)t.scrollIntoView();return false;" />
        <input type="submit" id="index_J" runat="server" value="J" onclick="var t=document.getElementById('j');if(t)t.scrollIntoView();return false;" />
        <input type="submit" id="index_K" runat="server" value="K" onclick="var t=document.getElementById('k');if(t)t.scrollIntoView();return false;" />
        <input type="submit" id="index_L" runat="server" value="L" onclick="var t=document.getElementById('l');if(t)t.scrollIntoView();return false;" />
        <input type="submit" id="index_M" runat="server" value="M" onclick="var t=document.getElementById('m');if(t)t.scrollIntoView();return false;" />
        <input type="submit" id="index_N" runat="server" value="N" onclick="var t=document.getElementById('n');if(t)t.scrollIntoView();return false;" />
        <input type="submit" id="index_O" runat="server" value="O" onclick="var t=document.getElementById('o');if(t)t.scrollIntoView();return false;" />
        <input type="submit" id="index_P" runat="server" value="P" onclick="var t=document.getElementById('p');if(t)t.scrollIntoView();return false;" />
        <input type="submit" id="index_Q" runat="server" value="Q" onclick="var t=document.getElementById('q');if(t)t.scrollIntoView();return false;" />
        <input type="submit" id="index_R" runat="server" value="R" onclick="var t=document.getElementById('r');if(t)t.scrollIntoView();return false;" />
        <input type="submit" id="index_S" runat="server" value="S" onclick="var t=document.getElementById('s');if(t)t.scrollIntoView();return false;" />
        <input type="submit" id="index_T" runat="server" value="T" onclick="var t=document.getElementById('t');if(t)t.scrollIntoView();return false;" />
        <input type="submit" id="index_U" runat="server" value="U" onclick="var t=document.getElementById('u');if(t)t.scrollIntoView();return false;" />
        <input type="submit" id="index_V" runat="server" value="V" onclick="var t=document.getElementById('v');if(t)t.scrollIntoView();return false;" />
        <input type="submit" id="index_W" runat="server" value="W" onclick="var t=document.getElementById('w');if(t)t.scrollIntoView();return false;" />
        <input type="submit" id="index_X" runat="server" value="X" onclick="var t=document.getElementById('x');if(t)t.scrollIntoView();return false;" />
        <input type="submit" id="index_Y" runat="server" value="Y" onclick="var t=document.getElementById('y');if(t)t.scrollIntoView();return false;" />
        <input type="submit" id="index_Z" runat="server" value="Z" onclick="var t=document.getElementById('z');if(t)t.scrollIntoView();return false;" />
        </div>
        <div class="list_content">
            <asp:PlaceHolder ID="ph_list_content" runat="server" />
        </div>
        <asp:Panel ID="pnl_edit" runat="server" Visible="false" />
        <asp:Panel ID="pnl_in_use_other_user" runat="server" Visible="false">
            <p>This item is being edited by <asp:Label ID="lbl_other_admin_user_name" runat="server" /> <asp:Label ID="lbl_other_user_lock_time" runat="server" />.</p>
            <asp:Button ID="btn_other_user_locked_close" runat="server" Text="Close" CausesValidation="false" />
        </asp:Panel>
        <asp:Panel ID="pnl_save_denied" runat="server" Visible="false">
            <p>Your changes were not saved: the item was taken over by <asp:Literal ID="lit_save_denied_user_and_time" runat="server" />.</p>
            <asp:Button ID="btn_save_denied_close" runat="server" Text="Close" CausesValidation="false" />
        </asp:Panel>
        <asp:Panel ID="pnl_delete_denied" runat="server" Visible="false">
            <p>The item was not deleted: it is held by <asp:Literal ID="lit_delete_denied_user_and_time" runat="server" />.</p>
            <asp:Button ID="btn_delete_denied_close" runat="server" Text="Close" CausesValidation="false" />
        </asp:Panel>
        <asp:Panel ID="pnl_default_view" runat="server">
            <p>Choose an item from the list to edit it.</p>
        </asp:Panel>
        <asp:Panel ID="pnl_save_add_view" runat="server" Visible="false">
            <p><asp:Literal ID="lit_save_add_item_name" runat="server" /> has been added.</p>
        </asp:Panel>
        <asp:Panel ID="pnl_save_edit_view" runat="server" Visible="false">
            <p><asp:Literal ID="lit_save_edit_item_name" runat="server" /> has been saved.</p>
        </asp:Panel>
        <asp:Panel ID="pnl_cancel_add_view" runat="server" Visible="false">
            <p>The new <asp:Literal ID="lit_cancel_add_item_name" runat="server" /> was not added.</p>
        </asp:Panel>
        <asp:Panel ID="pnl_cancel_edit_view" runat="server" Visible="false">
            <p>Changes to <asp:Literal ID="lit_cancel_edit_item_name" runat="server" /> were cancelled.</p>
        </asp:Panel>
        <asp:Panel ID="pnl_delete_view" runat="server" Visible="false">
            <p><asp:Literal ID="lit_delete_edit_item_name" runat="server" /> has been deleted.</p>
        </asp:Panel>
        <asp:Panel ID="pnl_no_changes" runat="server" Visible="false">
            <p>No changes were made to <asp:Literal ID="lit_no_changes" runat="server" />.</p>
        </asp:Panel>
        <asp:Panel ID="pnl_discontinue_complete" runat="server" Visible="false">
            <p><asp:Literal ID="lit_discontinue_complete" runat="server" />.</p>
        </asp:Panel>
    </ContentTemplate>
</asp:UpdatePanel>
