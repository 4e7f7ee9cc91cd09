<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.ManageServers" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>ManageServers</title>
  <script type="text/javascript">
    function ConfirmDelete() { return confirm(document.getElementById('confirmationText').value); }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Button ID="btnCompleteSync" runat="server" />
    <cms:QueryDataGrid ID="QueryDataGrid1" runat="server" AutoGenerateColumns="false" OnDeleteCommand="DeleteItem" OnEditCommand="CompleteSynchronization">
      <Columns>
        <asp:TemplateColumn><ItemTemplate><asp:ImageButton ID="btnDelete" runat="server" CommandName="Delete" CommandArgument='<%# Eval("ServerID") %>' ImageUrl="~/cmsdesk/Design/Controls/Grid/delete.gif" AlternateText="Delete" /> <a href="EditServer.aspx?id=<%# Eval("ServerID") %>" title="<%# editHint %>">Edit</a></ItemTemplate></asp:TemplateColumn>
        <asp:BoundColumn DataField="ServerName" />
        <asp:TemplateColumn><ItemTemplate><asp:LinkButton ID="btnCompleteSync" runat="server" CommandName="Edit" CommandArgument='<%# Eval("ServerID") %>' Text='<%# completesync %>' /></ItemTemplate></asp:TemplateColumn>
        <asp:BoundColumn DataField="ServerURL" />
      </Columns>
    </cms:QueryDataGrid>
    <asp:Button ID="btnNew" runat="server" />
    <asp:Literal ID="ltlConfirmScript" runat="server" />
  </form>
</body>
</html>
