<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.ForumGroupList" %>
<%@ Register TagPrefix="uc" TagName="ForumGroups" Src="~/cmsdesk/tools/Forums/ForumGroups.ascx" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>ForumGroupList</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <uc:ForumGroups ID="ForumGroups1" runat="server" />
  </form>
</body>
</html>
