<%@ Control Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.ForumPosts" %>
<%@ Register TagPrefix="uc" TagName="ForumPostForm" Src="~/cmsdesk/tools/Forums/ForumPostForm.ascx" %>
<asp:PlaceHolder ID="plcBreadCrumbs" runat="server"><asp:Label ID="lblBreadCrumb" runat="server" /></asp:PlaceHolder>
<asp:Label ID="lblInfo" runat="server" />
<asp:Label ID="lblError" runat="server" />
<asp:Label ID="lblForumDisplayName" runat="server" />
<asp:Label ID="lblForumDescription" runat="server" />
<asp:Label ID="lblForumClosedInfo" runat="server" />
<asp:PlaceHolder ID="panAddPost" runat="server"><asp:LinkButton ID="btnForumPostAdd" runat="server" CommandName="AddNewPost" OnCommand="ProcessForumPostRequest" /></asp:PlaceHolder>
<asp:DataGrid ID="CMSForumPostsRepeater" runat="server" AutoGenerateColumns="false" ShowHeader="false">
      <Columns>
        <asp:TemplateColumn><ItemTemplate><%# GetPostStartIndent(Eval("PostIDPath")) %><div class="<%# GetPostClass() %>"><b><%# Server.HtmlEncode(Convert.ToString(Eval("PostSubject"))) %></b> <%# titleForumPostAuthor %> <%# Server.HtmlEncode(Convert.ToString(Eval("PostUserName"))) %> <%# titleForumPostTime %> <%# Eval("PostTime") %><br /><%# Server.HtmlEncode(Convert.ToString(Eval("PostText"))) %><br />
          <asp:LinkButton ID="btnForumPostReply" runat="server" CommandName="ReplyToPost" CommandArgument='<%# Eval("PostID") %>' Text='<%# titleForumPostReply %>' />
          <asp:LinkButton ID="btnForumPostEdit" runat="server" CommandName="EditPost" CommandArgument='<%# Eval("PostID") %>' Text='<%# titleForumPostEdit %>' Visible='<%# CanModifyForumPost %>' />
          <asp:ImageButton ID="btnForumPostDelete" runat="server" CommandName="Delete" CommandArgument='<%# Eval("PostID") %>' OnClick="DeleteForumPost" ImageUrl="~/cmsdesk/Design/Controls/Grid/delete.gif" AlternateText="Delete" Visible='<%# CanDeleteForumPost %>' /></div><%# GetPostEndIndent(Eval("PostIDPath")) %></ItemTemplate></asp:TemplateColumn>
      </Columns>
    </asp:DataGrid>
<asp:Panel ID="panForumPostForm" runat="server"><uc:ForumPostForm ID="CMSForumPostForm" runat="server" /></asp:Panel>
<asp:Literal ID="ltlScript" runat="server" />
