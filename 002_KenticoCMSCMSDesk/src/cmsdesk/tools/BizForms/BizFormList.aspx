<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.BizFormList" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>BizFormList</title>
  <script type="text/javascript">
    function ConfirmDelete() { return confirm(document.getElementById('confirmationText').value); }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Button ID="btnAddForm" runat="server" />
    <cms:QueryDataGrid ID="QueryDataGrid1" runat="server" AutoGenerateColumns="false" OnDeleteCommand="DeleteItem">
      <Columns>
        <asp:TemplateColumn><ItemTemplate><asp:ImageButton ID="btnDelete" runat="server" CommandName="Delete" CommandArgument='<%# Eval("FormID") %>' ImageUrl="~/cmsdesk/Design/Controls/Grid/delete.gif" AlternateText="Delete" /> <a href="EditBizForm.aspx?id=<%# Eval("FormID") %>" title="<%# editHint %>">Edit</a> <a href="TestBizForm.aspx?id=<%# Eval("FormID") %>" title="<%# testHint %>">Test</a></ItemTemplate></asp:TemplateColumn>
        <asp:BoundColumn DataField="FormName" />
        <asp:HyperLinkColumn DataTextField="FormItems" DataNavigateUrlField="FormID" DataNavigateUrlFormatString="ViewBizFormData.aspx?id={0}" />
      </Columns>
    </cms:QueryDataGrid>
    <asp:Literal ID="ltlConfirmScript" runat="server" />
    <asp:Label ID="lblHeader" runat="server" />
  </form>
</body>
</html>
