<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.EditRoleUsers" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>EditRoleUsers</title>
  <script type="text/javascript">
    function ConfirmDelete() { return confirm(document.getElementById('confirmationText').value); }
    function AddUser(roleId) { window.open('AddUser.aspx?roleid=' + roleId, 'AddUser', 'width=400,height=400'); }
    function GoBack() { location.href = 'RoleList.aspx'; }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblUsersHeader" runat="server" />
    <asp:Literal ID="ltlButtonAddUser" runat="server" />
    <asp:Literal ID="ltlConfirmScript" runat="server" />
    <asp:Label ID="lblHeader" runat="server" />
    <cms:QueryDataGrid ID="Querydatagrid1" runat="server" AutoGenerateColumns="false" OnDeleteCommand="DeleteItem">
      <Columns>
        <asp:TemplateColumn><ItemTemplate><asp:ImageButton ID="btnDelete" runat="server" CommandName="Delete" CommandArgument='<%# Eval("UserID") %>' ImageUrl="~/cmsdesk/Design/Controls/Grid/delete.gif" AlternateText="Delete" /></ItemTemplate></asp:TemplateColumn>
        <asp:BoundColumn DataField="UserName" />
        <asp:BoundColumn DataField="FullName" />
        <asp:BoundColumn DataField="Email" />
      </Columns>
    </cms:QueryDataGrid>
    <asp:Button ID="btnOK" runat="server" />
    <asp:Literal ID="ltlScript" runat="server" />
  </form>
</body>
</html>
