<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.ViewFile" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>ViewFile</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblFileName" runat="server" />
    <asp:Label ID="lblFileNameValue" runat="server" />
    <asp:Label ID="lblFileSize" runat="server" />
    <asp:Label ID="lblFileSizeValue" runat="server" />
    <asp:Label ID="lblFilePath" runat="server" />
    <asp:Label ID="lblFilePathValue" runat="server" />
    <asp:Label ID="lblViewFile" runat="server" />
    <asp:Literal ID="ltlViewFileValue" runat="server" />
  </form>
</body>
</html>
