<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.News_Edit" %>
<%@ Register TagPrefix="FTB" Namespace="FreeTextBoxControls" Assembly="FreeTextBox" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>News_Edit</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Label ID="lblInfo" runat="server" />
    <asp:Label ID="lblNewsTitle" runat="server" />
    <asp:Label ID="lblNewsSummary" runat="server" />
    <asp:Label ID="lblError" runat="server" />
    <asp:TextBox ID="txtNewsTitle" runat="server" />
    <asp:Button ID="btnOK" runat="server" />
    <asp:Button ID="btnCancel" runat="server" />
    <FTB:FreeTextBox ID="txtNewsSummary" runat="server" />
    <asp:Literal ID="ltlScript" runat="server" />
    <asp:Label ID="lblNewsText" runat="server" />
    <asp:Label ID="lblNewsReleaseDate" runat="server" />
    <FTB:FreeTextBox ID="txtNewsText" runat="server" />
    <asp:TextBox ID="txtNewsReleaseDate" runat="server" />
  </form>
</body>
</html>
