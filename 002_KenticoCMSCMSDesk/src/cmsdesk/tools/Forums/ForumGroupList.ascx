<%@ Control Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.ForumGroupListControl" %>
<%@ Register TagPrefix="uc" TagName="ForumGroups" Src="~/cmsdesk/tools/Forums/ForumGroups.ascx" %>
<%@ Register TagPrefix="uc" TagName="ForumPosts" Src="~/cmsdesk/tools/Forums/ForumPosts.ascx" %>
<asp:PlaceHolder ID="plForumPostList" runat="server">
      <uc:ForumPosts ID="ForumPosts1" runat="server" />
    </asp:PlaceHolder>
<asp:PlaceHolder ID="plGroupList" runat="server">
      <uc:ForumGroups ID="ForumGroups1" runat="server" />
    </asp:PlaceHolder>
<asp:Button ID="btnMainButton" runat="server" />
