<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.ViewBizFormData" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>ViewBizFormData</title>
  <script type="text/javascript">
    function ConfirmDelete() { return confirm(document.getElementById('confirmationText').value); }
    function SelectFields(formId) { window.open('BizFormFields.aspx?id=' + formId, 'SelectFields', 'width=400,height=400'); }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <cms:BasicDataGrid ID="BasicDataGrid1" runat="server" AutoGenerateColumns="false">
      <Columns>
        <asp:TemplateColumn><ItemTemplate><asp:ImageButton ID="btnDelete" runat="server" CommandName="Delete" CommandArgument='<%# Eval("ItemID") %>' ImageUrl="~/cmsdesk/Design/Controls/Grid/delete.gif" AlternateText="Delete" /> <a href="EditBizFormEntry.aspx?formid=<%# FormID %>&id=<%# Eval("ItemID") %>" title="<%# editHint %>">Edit</a> <a href="ViewBizFormEntry.aspx?formid=<%# FormID %>&id=<%# Eval("ItemID") %>" title="<%# viewHint %>">View</a></ItemTemplate></asp:TemplateColumn>
      </Columns>
    </cms:BasicDataGrid>
    <asp:Literal ID="ltlConfirmScript" runat="server" />
    <asp:Label ID="lblHeader" runat="server" />
    <asp:HyperLink ID="lnkSelectFields" runat="server" />
    <asp:HyperLink ID="lnkExportXLS" runat="server" />
  </form>
</body>
</html>
