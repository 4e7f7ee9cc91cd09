<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.ForumGroupEdit" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>ForumGroupEdit</title>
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
    <asp:Label ID="lblForumGroupID" runat="server" />
    <asp:Label ID="lblForumGroupIDValue" runat="server" />
    <asp:Label ID="lblForumGroupDisplayName" runat="server" />
    <asp:TextBox ID="txtForumGroupDisplayName" runat="server" />
    <asp:Label ID="lblForumGroupCodeName" runat="server" />
    <asp:TextBox ID="txtForumGroupCodeName" runat="server" />
    <asp:Label ID="lblForumGroupDescription" runat="server" />
    <asp:TextBox ID="txtForumGroupDescription" runat="server" />
    <asp:Button ID="btnOK" runat="server" />
    <asp:Button ID="btnCancel" runat="server" />
    <asp:Literal ID="ltlScript" runat="server" />
  </form>
</body>
</html>
