<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.PermissionNameList" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>PermissionNameList</title>
  <script type="text/javascript">
    function ConfirmDelete() { return confirm(document.getElementById('confirmationText').value); }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <cms:QueryDataGrid ID="QueryDataGrid1" runat="server" AutoGenerateColumns="false" OnDeleteCommand="DeleteItem">
      <Columns>
        <asp:TemplateColumn><ItemTemplate><asp:ImageButton ID="btnDelete" runat="server" CommandName="Delete" CommandArgument='<%# Eval("PermissionID") %>' ImageUrl="~/cmsdesk/Design/Controls/Grid/delete.gif" AlternateText="Delete" /> <a href="PermissionNameEdit.aspx?id=<%# Eval("PermissionID") %>&classid=<%# Request.QueryString["classid"] %>&resourceid=<%# Request.QueryString["resourceid"] %>" title="<%# editHint %>">Edit</a></ItemTemplate></asp:TemplateColumn>
        <asp:BoundColumn DataField="PermissionDisplayName" />
        <asp:BoundColumn DataField="PermissionName" />
      </Columns>
    </cms:QueryDataGrid>
    <asp:Literal ID="ltlConfirmScript" runat="server" />
    <asp:Label ID="lblHeader" runat="server" />
  </form>
</body>
</html>
