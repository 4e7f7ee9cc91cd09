<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.FileManagerNew" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>FileManagerNew</title>
  <script type="text/javascript">
    function Cancel(idpath) { location.href = 'FileManagerListing.aspx?idpath=' + encodeURIComponent(idpath); }
    function RefreshTree() { parent.frames['tree'].ReloadSelectedNode(); }
  </script>
</head>
<body>
  <form id="form1" method="post" enctype="multipart/form-data" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Label ID="lblInfo" runat="server" />
    <asp:Label ID="lblError" runat="server" />
    <asp:Panel ID="pnlForm" runat="server">
      <asp:RadioButton ID="radFile" runat="server" GroupName="NewItem" Checked="True" AutoPostBack="True" />
      <asp:Label ID="lblFileName" runat="server" />
      <input type="file" id="upload" runat="server" />
      <asp:RadioButton ID="radFolder" runat="server" GroupName="NewItem" AutoPostBack="True" />
      <asp:Label ID="lblFolderName" runat="server" />
      <asp:TextBox ID="txtFolderName" runat="server" />
      <asp:Button ID="btnOK" runat="server" />
      <asp:Button ID="btnCancel" runat="server" />
    </asp:Panel>
    <asp:Literal ID="ltlScript" runat="server" />
  </form>
</body>
</html>
