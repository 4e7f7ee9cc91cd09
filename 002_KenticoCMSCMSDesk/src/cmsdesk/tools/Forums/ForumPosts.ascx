<%@ Control Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.ForumPosts" %>
<%@ Register TagPrefix="uc" TagName="ForumPostForm" Src="~/cmsdesk/tools/Forums/ForumPostForm.ascx" %>
<asp:Label ID="lblInfo" runat="server" />
<asp:Label ID="lblError" runat="server" />
<asp:LinkButton ID="btnForumPostAdd" runat="server" />
<asp:PlaceHolder ID="panAddPost" runat="server"></asp:PlaceHolder>
<asp:Label ID="lblForumDisplayName" runat="server" />
<asp:Label ID="lblForumDescription" runat="server" />
<asp:DataGrid ID="CMSForumPostsRepeater" runat="server" AutoGenerateColumns="false">
      <Columns>
        <asp:TemplateColumn><ItemTemplate><b><%# Eval("PostSubject") %></b> <%# Eval("PostUserName") %> <%# Eval("PostTime") %><br /><%# Eval("PostText") %> <asp:ImageButton ID="btnForumPostDelete" runat="server" CommandName="Delete" CommandArgument='<%# Eval("PostID") %>' ImageUrl="~/cmsdesk/Design/Controls/Grid/delete.gif" AlternateText="Delete" /></ItemTemplate></asp:TemplateColumn>
      </Columns>
    </asp:DataGrid>
<uc:ForumPostForm ID="CMSForumPostForm" runat="server" />
<asp:Panel ID="panForumPostForm" runat="server"></asp:Panel>
<asp:Literal ID="ltlScript" runat="server" />
<asp:Label ID="lblForumClosedInfo" runat="server" />
<asp:Label ID="lblBreadCrumb" runat="server" />
<asp:PlaceHolder ID="plcBreadCrumbs" runat="server"></asp:PlaceHolder>
