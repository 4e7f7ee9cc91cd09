<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.ShowHistoryVersion" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>ShowHistoryVersion</title>
</head>
<body>
  <form id="Form2" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <cms:CMSViewer ID="CMSViewer1" runat="server" />
    <asp:Panel ID="pnlFile" runat="server">
      <asp:Label ID="lblFilePathValue" runat="server" />
      <asp:Label ID="lblFilePath" runat="server" />
      <asp:Label ID="lblFileSizeValue" runat="server" />
      <asp:Label ID="lblFileSize" runat="server" />
      <asp:Label ID="lblFileNameValue" runat="server" />
      <asp:Label ID="lblFileName" runat="server" />
      <asp:Label ID="lblViewFile" runat="server" />
      <asp:Literal ID="ltlViewFileValue" runat="server" />
    </asp:Panel>
  </form>
</body>
</html>
