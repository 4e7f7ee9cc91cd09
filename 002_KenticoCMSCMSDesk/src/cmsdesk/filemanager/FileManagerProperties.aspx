<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.FileManagerProperties" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>FileManagerProperties</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Label ID="lblFileName" runat="server" />
    <asp:Label ID="lblFileLastModified" runat="server" />
    <asp:Label ID="lblFileNameValue" runat="server" />
    <asp:Label ID="lblFileLastModifiedValue" runat="server" />
    <asp:Label ID="lblFileSize" runat="server" />
    <asp:Label ID="lblFileSizeValue" runat="server" />
    <asp:Label ID="lblType" runat="server" />
    <asp:Label ID="lblTypeValue" runat="server" />
    <asp:Label ID="lblPath" runat="server" />
    <asp:Label ID="lblPathValue" runat="server" />
  </form>
</body>
</html>
