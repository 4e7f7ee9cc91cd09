<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.ListMyRecycleBin" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>ListMyRecycleBin</title>
  <script type="text/javascript">
    function ConfirmDestroy() { return confirm(document.getElementById('confirmationText').value); }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Literal ID="ltlConfirmScript" runat="server" />
    <asp:Label ID="lblError" runat="server" />
    <asp:Button ID="btnEmptyRecBin" runat="server" />
    <asp:Label ID="lblHeader" runat="server" />
    <cms:QueryDataGrid ID="QueryDataGrid1" runat="server" AutoGenerateColumns="false" OnDeleteCommand="DeleteItem" QueryName="cms.root.selectmyrecyclebin">
      <Columns>
        <asp:TemplateColumn><ItemTemplate><a href='../content/Restore.aspx?versionHistoryID=<%# Eval("VersionHistoryID") %>' title='<%# restoreHint %>'><img src="../Design/Controls/Grid/restore.gif" alt='<%# restoreHint %>' /></a><asp:ImageButton ID="btnDelete" runat="server" CommandName="Delete" CommandArgument='<%# Eval("VersionHistoryID") %>' ImageUrl="~/cmsdesk/Design/Controls/Grid/delete.gif" AlternateText="Delete" /></ItemTemplate></asp:TemplateColumn>
        <asp:BoundColumn DataField="NodeNamePath" />
        <asp:BoundColumn DataField="ModifiedWhen" />
      </Columns>
    </cms:QueryDataGrid>
  </form>
</body>
</html>
