<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.ClassEdit" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>ClassEdit</title>
  <script type="text/javascript">
    function RefreshTree() { parent.frames['tree'].ReloadSelectedNode(); }
    function RefreshTreeAfterInsert() { parent.frames['tree'].ReloadSelectedNode(); }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblIsCoupledClass" runat="server" />
    <asp:CheckBox ID="chkIsCoupledClass" runat="server" />
    <asp:Label ID="lblApplicationName" runat="server" />
    <asp:Label ID="lblUseVersioningAndWorkflow" runat="server" />
    <asp:DropDownList ID="drpWorkflow" runat="server" />
    <asp:CheckBox ID="chkUseVersioning" runat="server" AutoPostBack="True" />
    <asp:Label ID="lblWorkflow" runat="server" />
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Label ID="lblError" runat="server" />
    <asp:Label ID="lblInfo" runat="server" />
    <asp:Label ID="lblClassID" runat="server" />
    <asp:Label ID="lblClassIDValue" runat="server" />
    <asp:Label ID="lblClassDisplayName" runat="server" />
    <asp:TextBox ID="txtClassDisplayName" runat="server" />
    <asp:Label ID="lblClassName" runat="server" />
    <asp:TextBox ID="txtClassName" runat="server" />
    <asp:Button ID="btnOK" runat="server" />
    <asp:Button ID="btnCancel" runat="server" />
    <asp:Literal ID="ltlScript" runat="server" />
  </form>
</body>
</html>
