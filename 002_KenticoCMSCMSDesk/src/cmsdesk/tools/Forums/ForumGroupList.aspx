<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.ForumGroupList" %>
<%@ Register TagPrefix="uc" TagName="ForumGroupList" Src="~/cmsdesk/tools/Forums/ForumGroupList.ascx" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>ForumGroupList</title>
  <script type="text/javascript">
    function ForumGroupConfirmDelete() { return confirm(document.getElementById('confirmationTextForumGroup').value); }
    function ForumConfirmDelete() { return confirm(document.getElementById('confirmationTextForum').value); }
    function ForumPostConfirmDelete() { return confirm(document.getElementById('confirmationTextForumPost').value); }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <uc:ForumGroupList ID="ForumGroupList1" runat="server" />
  </form>
</body>
</html>
