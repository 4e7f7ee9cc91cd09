<%@ Control Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.ForumGroups" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<asp:Label ID="lblInfo" runat="server" />
<asp:Label ID="lblError" runat="server" />
<cms:QueryRepeater ID="CMSForumsForumGroupList" runat="server" EnableViewState="false">
      <ItemTemplate>
        <div>
          <b><%# Eval("GroupDisplayName") %></b>
          <asp:HyperLink ID="lnkForumGroupEdit" runat="server" NavigateUrl='<%# "ForumGroupEdit.aspx?forumgroupid=" + Eval("GroupID") %>' ImageUrl="~/cmsdesk/Design/Controls/Grid/edit.gif" Text="Edit" ToolTip='<%# titleForumGroupEdit %>' Visible='<%# CanModifyForumGroup %>' />
          <asp:ImageButton ID="btnForumGroupDelete" runat="server" CommandName="Delete" CommandArgument='<%# Eval("GroupID") %>' OnClick="DeleteForumGroup" ImageUrl="~/cmsdesk/Design/Controls/Grid/delete.gif" AlternateText="Delete" />
          <asp:LinkButton ID="btnAddForum" runat="server" CommandArgument='<%# Eval("GroupID") %>' OnCommand="AddForum" />
          <cms:QueryRepeater ID="CMSForumsForumList" runat="server" QueryName="CMSForums.Forum.SelectList" WhereCondition='<%# "ForumGroupID = " + DataBinder.Eval(Container.DataItem, "GroupID") %>' OnItemDataBound="CMSForumsForumList_ItemDataBound" OnPreRender="HideEmptyQueryRepeater">
            <ItemTemplate>
              <div><asp:HyperLink ID="lnkForumPosts" runat="server" NavigateUrl='<%# "ForumGroupList.aspx?forumid=" + Eval("ForumID") %>' Text='<%# Eval("ForumDisplayName") %>' /> <%# Eval("ForumThreads") %> <%# Eval("ForumPosts") %> <asp:HyperLink ID="lnkForumEdit" runat="server" NavigateUrl='<%# "ForumEdit.aspx?forumid=" + Eval("ForumID") %>' ImageUrl="~/cmsdesk/Design/Controls/Grid/edit.gif" Text="Edit" ToolTip='<%# titleForumEdit %>' Visible='<%# CanModifyForum %>' /> <asp:ImageButton ID="btnForumDelete" runat="server" CommandName="Delete" CommandArgument='<%# Eval("ForumID") %>' OnClick="DeleteForum" ImageUrl="~/cmsdesk/Design/Controls/Grid/delete.gif" AlternateText="Delete" /></div>
            </ItemTemplate>
          </cms:QueryRepeater>
        </div>
      </ItemTemplate>
    </cms:QueryRepeater>
<asp:Literal ID="ltlConfirmScript" runat="server" />
