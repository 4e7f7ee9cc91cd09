<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.ForumEdit" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>ForumEdit</title>
  <script type="text/javascript">
    function GoBack() { location.href = 'ForumGroupList.aspx'; }
    function GoBackQuery(query) { location.href = 'ForumGroupList.aspx' + query; }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Label ID="lblInfo" runat="server" />
    <asp:Label ID="lblError" runat="server" />
    <asp:Label ID="lblForumID" runat="server" />
    <asp:Label ID="lblForumIDValue" runat="server" />
    <asp:Label ID="lblForumGroupID" runat="server" />
    <asp:Label ID="lblForumGroupIDValue" runat="server" />
    <asp:Label ID="lblForumDisplayName" runat="server" />
    <asp:TextBox ID="txtForumDisplayName" runat="server" />
    <asp:Label ID="lblForumCodeName" runat="server" />
    <asp:TextBox ID="txtForumCodeName" runat="server" />
    <asp:Label ID="lblForumDescription" runat="server" />
    <asp:TextBox ID="txtForumDescription" runat="server" />
    <asp:Button ID="btnOK" runat="server" />
    <asp:Button ID="btnCancel" runat="server" />
    <asp:Label ID="lblForumSendEmailsTo" runat="server" />
    <asp:TextBox ID="txtForumSendEmailsTo" runat="server" />
    <asp:CheckBox ID="cbForumDisplayEmails" runat="server" />
    <asp:CheckBox ID="cbForumRequireEmail" runat="server" />
    <asp:CheckBox ID="cbForumOpen" runat="server" />
    <asp:CheckBox ID="cbForumModerated" runat="server" />
    <asp:Literal ID="ltlScript" runat="server" />
  </form>
</body>
</html>
