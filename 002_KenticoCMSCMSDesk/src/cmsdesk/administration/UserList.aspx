<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.UserList" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>UserList</title>
  <script type="text/javascript">
    function ConfirmDelete() { return confirm(document.getElementById('confirmationText').value); }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Button ID="btnSearch" runat="server" />
    <asp:TextBox ID="txtFilter" runat="server" />
    <asp:Label ID="lblHeader" runat="server" />
    <cms:QueryDataGrid ID="QueryDataGrid1" runat="server" AutoGenerateColumns="false" OnDeleteCommand="DeleteItem">
      <Columns>
        <asp:TemplateColumn><ItemTemplate><asp:ImageButton ID="btnDelete" runat="server" CommandName="Delete" CommandArgument='<%# Eval("UserID") %>' ImageUrl="~/cmsdesk/Design/Controls/Grid/delete.gif" AlternateText="Delete" /> <a href="EditUser.aspx?id=<%# Eval("UserID") %>" title="<%# editHint %>">Edit</a> <a href="EditUserRoles.aspx?userid=<%# Eval("UserID") %>" title="<%# rolesHint %>">Roles</a></ItemTemplate></asp:TemplateColumn>
        <asp:BoundColumn DataField="UserName" />
        <asp:BoundColumn DataField="FullName" />
        <asp:BoundColumn DataField="Email" />
      </Columns>
    </cms:QueryDataGrid>
    <asp:Literal ID="ltlConfirmScript" runat="server" />
  </form>
</body>
</html>
