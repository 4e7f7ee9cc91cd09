<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.ImportedFilesList" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>ImportedFilesList</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="false">
      <Columns>
        <asp:TemplateColumn><ItemTemplate><asp:CheckBox ID="chkSelect" runat="server" /></ItemTemplate></asp:TemplateColumn>
        <asp:BoundColumn DataField="FileVirtualPath" />
        <asp:BoundColumn DataField="Result" />
        <asp:BoundColumn DataField="FileID" Visible="false" />
      </Columns>
    </asp:DataGrid>
    <asp:Label ID="lblSubHeader" runat="server" />
    <asp:Label ID="lblTitle" runat="server" />
    <asp:Label ID="lblTargetAliasPath" runat="server" />
    <asp:Button ID="btnSelectPath" runat="server" />
    <asp:Label ID="lblDeleteImported" runat="server" />
    <asp:CheckBox ID="txtDeleteImported" runat="server" />
    <asp:Button ID="btnStartImport" runat="server" />
    <asp:CheckBox ID="chkDeleteImported" runat="server" />
    <asp:TextBox ID="txtTargetAliasPath" runat="server" />
    <asp:TextBox ID="txtTargetAliasPath_name" runat="server" />
    <asp:Label ID="lblWereImported" runat="server" />
    <asp:Literal ID="ltlChoosePath" runat="server" />
  </form>
</body>
</html>
