<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.TransformationList" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>TransformationList</title>
  <script type="text/javascript">
    function ConfirmDelete() { return confirm(document.getElementById('confirmationText').value); }
    function Reload() { location.href = location.href; }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Literal ID="ltlConfirmScript" runat="server" />
    <asp:Literal ID="ltlScript" runat="server" />
    <cms:BasicDataGrid ID="Grid1" runat="server" AutoGenerateColumns="false" OnDeleteCommand="DeleteItem">
      <Columns>
        <asp:TemplateColumn><ItemTemplate><asp:ImageButton ID="btnDelete" runat="server" CommandName="Delete" CommandArgument='<%# Eval("TransformationFullName") %>' ImageUrl="~/cmsdesk/Design/Controls/Grid/delete.gif" AlternateText="Delete" /> <a href="TransformationEdit.aspx?transformation=<%# Eval("TransformationFullName") %>" title="<%# editHint %>">Edit</a></ItemTemplate></asp:TemplateColumn>
        <asp:BoundColumn DataField="TransformationName" />
        <asp:BoundColumn DataField="TransformationType" />
      </Columns>
    </cms:BasicDataGrid>
  </form>
</body>
</html>
