<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.History" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>History</title>
  <script type="text/javascript">
    function ConfirmDestroy() { return confirm(document.getElementById('confirmationText').value); }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblError" runat="server" />
    <asp:Literal ID="ltlConfirmScript" runat="server" />
    <asp:Button ID="btnDestroyHistory" runat="server" />
    <asp:Label ID="lblHeader" runat="server" />
    <cms:QueryDataGrid ID="QueryDataGrid1" runat="server" AutoGenerateColumns="false" QueryName="cms.versionhistory.selectlist">
      <Columns>
        <asp:TemplateColumn><ItemTemplate><a href='ShowHistoryVersion.aspx?VersionHistoryID=<%# Eval("VersionHistoryID") %>' target="_blank" title='<%# viewHint %>'><img src="../Design/Controls/Grid/view.gif" alt='<%# viewHint %>' /></a><asp:HyperLink runat="server" Visible='<%# allowRollbackString %>' NavigateUrl='<%# "Rollback.aspx?VersionHistoryID=" + Eval("VersionHistoryID") + "&NodeID=" + Eval("NodeID") + "&idpath=" + idpath + "&culture=" + Request.QueryString["culture"] %>' ToolTip='<%# rollbackHint %>' ImageUrl="~/cmsdesk/Design/Controls/Grid/rollback.gif" /><asp:ImageButton ID="btnDelete" runat="server" CommandName="Delete" CommandArgument='<%# Eval("VersionHistoryID") %>' ImageUrl="~/cmsdesk/Design/Controls/Grid/delete.gif" AlternateText="Delete" /></ItemTemplate></asp:TemplateColumn>
        <asp:BoundColumn DataField="ModifiedWhen" />
        <asp:BoundColumn DataField="ModifiedByUserFullName" />
        <asp:BoundColumn DataField="VersionNumber" />
        <asp:BoundColumn DataField="VersionComment" />
        <asp:BoundColumn DataField="PublishFrom" />
        <asp:BoundColumn DataField="PublishTo" />
        <asp:BoundColumn DataField="WasPublishedFrom" />
        <asp:BoundColumn DataField="WasPublishedTo" />
      </Columns>
    </cms:QueryDataGrid>
    <asp:Label ID="lblInfo" runat="server" />
  </form>
</body>
</html>
