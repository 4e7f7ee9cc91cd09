<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.ViewHeader" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>ViewHeader</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <asp:RadioButton ID="radShowLastVersion" runat="server" AutoPostBack="True" GroupName="ViewMode" />
    <asp:RadioButton ID="radShowPublishedVersion" runat="server" AutoPostBack="True" GroupName="ViewMode" Checked="true" />
    <asp:RadioButton ID="radEdit" runat="server" AutoPostBack="True" GroupName="ViewMode" />
    <asp:Literal ID="ltlScript" runat="server" />
  </form>
</body>
</html>
