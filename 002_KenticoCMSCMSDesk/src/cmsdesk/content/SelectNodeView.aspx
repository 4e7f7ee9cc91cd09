<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.SelectNodeView" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>SelectNodeView</title>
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
    <table id="tab1" runat="server"><tr><td></td></tr></table>
    <cms:CMSDataGrid ID="CMSDataGrid1" runat="server" AutoGenerateColumns="false">
      <Columns>
        <asp:BoundColumn DataField="FileName" />
        <asp:BoundColumn DataField="FileSize" />
        <asp:BoundColumn DataField="FilePath" />
      </Columns>
    </cms:CMSDataGrid>
  </form>
</body>
</html>
