<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.FileManagerEdit" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>FileManagerEdit</title>
  <script type="text/javascript">
    function Cancel(parentIDPath) { location.href = 'FileManagerListing.aspx?idpath=' + encodeURIComponent(parentIDPath); }
    function Refresh(idpath, parentID) { parent.frames['treedata'].location.href = 'FileManagerTreeData.aspx?action=expandnode&nodeid=' + encodeURIComponent(parentID) + '&selectID=' + encodeURIComponent(idpath); }
  </script>
</head>
<body>
  <form id="form1" method="post" enctype="multipart/form-data" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Label ID="lblInfo" runat="server" />
    <asp:Label ID="lblError" runat="server" />
    <asp:Panel ID="pnlFile" runat="server">
      <asp:Button ID="btnFileOK" runat="server" />
      <asp:RadioButton ID="radFileRename" runat="server" GroupName="FileAction" AutoPostBack="True" />
      <asp:RadioButton ID="radFileUpdate" runat="server" GroupName="FileAction" AutoPostBack="True" />
      <asp:Label ID="lblFileUpdate" runat="server" />
      <input type="file" id="upload" runat="server" />
      <asp:TextBox ID="txtFileName" runat="server" />
      <asp:Button ID="btnFileCancel" runat="server" />
      <asp:Label ID="lblFileName" runat="server" />
    </asp:Panel>
    <asp:Panel ID="pnlFolder" runat="server">
      <asp:Button ID="btnFolderOK" runat="server" />
      <asp:Button ID="btnFolderCancel" runat="server" />
      <asp:Label ID="lblFolderName" runat="server" />
      <asp:TextBox ID="txtFolderName" runat="server" />
    </asp:Panel>
    <asp:Literal ID="ltlScript" runat="server" />
  </form>
</body>
</html>
