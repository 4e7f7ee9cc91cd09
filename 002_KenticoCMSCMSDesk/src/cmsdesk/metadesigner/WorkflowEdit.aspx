<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.WorkflowEdit" %>
<%@ Register TagPrefix="uc" TagName="WorkflowDesigner" Src="~/cmsdesk/metadesigner/WorkflowDesigner.ascx" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>WorkflowEdit</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Label ID="lblError" runat="server" />
    <asp:Label ID="lblInfo" runat="server" />
    <asp:Label ID="lblWorkflowID" runat="server" />
    <asp:Label ID="lblWorkflowIDValue" runat="server" />
    <asp:Label ID="lblWorkflowDisplayName" runat="server" />
    <asp:TextBox ID="txtWorkflowDisplayName" runat="server" />
    <asp:Label ID="lblWorkflowName" runat="server" />
    <asp:TextBox ID="txtWorkflowName" runat="server" />
    <asp:Button ID="btnOK" runat="server" />
    <asp:Button ID="btnCancel" runat="server" />
    <asp:Literal ID="ltlScript" runat="server" />
    <asp:Panel ID="pnlSteps" runat="server">
      <uc:WorkflowDesigner ID="WorkflowDesigner1" runat="server" />
    </asp:Panel>
  </form>
</body>
</html>
