<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.ForumModeratedPosts" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>ForumModeratedPosts</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <cms:QueryDataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="false" QueryName="cmsforums.forumpost.selectlist" WhereCondition="PostApprovedByUserID IS NULL">
      <Columns>
        <asp:BoundColumn DataField="PostID" Visible="false" />
        <asp:TemplateColumn><ItemTemplate><asp:CheckBox ID="chkApprove" runat="server" /></ItemTemplate></asp:TemplateColumn>
        <asp:TemplateColumn><ItemTemplate><asp:CheckBox ID="chkDelete" runat="server" /></ItemTemplate></asp:TemplateColumn>
        <asp:TemplateColumn><ItemTemplate><%# Server.HtmlEncode(Convert.ToString(Eval("PostSubject"))) %></ItemTemplate></asp:TemplateColumn>
      </Columns>
    </cms:QueryDataGrid>
    <asp:Button ID="btnSave" runat="server" />
    <asp:Label ID="lblError" runat="server" />
  </form>
</body>
</html>
