<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.ResourceList" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>ResourceList</title>
  <script type="text/javascript">
    function ConfirmDelete() { return confirm(document.getElementById('confirmationText').value); }
    function Reload() { location.href = location.href; }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <cms:QueryDataGrid ID="QueryDataGrid1" runat="server" AutoGenerateColumns="false" OnDeleteCommand="DeleteItem" QueryName="CMS.Resource.selectlist">
      <Columns>
        <asp:TemplateColumn><ItemTemplate><asp:ImageButton ID="btnDelete" runat="server" CommandName="Delete" CommandArgument='<%# Eval("ResourceID") %>' ImageUrl="~/cmsdesk/Design/Controls/Grid/delete.gif" AlternateText="Delete" /> <a href="ResourceEdit.aspx?id=<%# Eval("ResourceID") %>" title="<%# editHint %>">Edit</a></ItemTemplate></asp:TemplateColumn>
        <asp:BoundColumn DataField="ResourceDisplayName" />
        <asp:BoundColumn DataField="ResourceName" />
      </Columns>
    </cms:QueryDataGrid>
    <asp:Literal ID="ltlConfirmScript" runat="server" />
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Literal ID="ltlScript" runat="server" />
  </form>
</body>
</html>
