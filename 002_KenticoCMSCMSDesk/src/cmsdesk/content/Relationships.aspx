<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.Relationships" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>Relationships</title>
  <script type="text/javascript">
    function ConfirmDelete() { return confirm(document.getElementById('confirmationText').value); }
    function DeleteDenied() { alert(document.getElementById('confirmationText').value); window.event.preventDefault(); }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Button ID="btnAddRelationship" runat="server" />
    <asp:Label ID="lblHeader" runat="server" />
    <cms:QueryDataGrid ID="QueryDataGrid1" runat="server" AutoGenerateColumns="false" OnDeleteCommand="DeleteItem" QueryName="cms.relationship.selectlist">
      <Columns>
        <asp:TemplateColumn><ItemTemplate><asp:ImageButton ID="btnDelete" runat="server" CommandName="Delete" CommandArgument='<%# Eval("LeftNodeID") + "," + Eval("RightNodeID") + "," + Eval("RelationshipNameID") %>' ImageUrl="~/cmsdesk/Design/Controls/Grid/delete.gif" AlternateText="Delete" /></ItemTemplate></asp:TemplateColumn>
        <asp:BoundColumn DataField="LeftNodeName" />
        <asp:BoundColumn DataField="RelationshipDisplayName" />
        <asp:BoundColumn DataField="RightNodeName" />
      </Columns>
    </cms:QueryDataGrid>
    <asp:Literal ID="ltlConfirmScript" runat="server" />
    <asp:Literal ID="ltlScript" runat="server" />
  </form>
</body>
</html>
