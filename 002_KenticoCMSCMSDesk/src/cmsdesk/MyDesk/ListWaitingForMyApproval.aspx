<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.ListWaitingForMyApproval" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>ListWaitingForMyApproval</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <cms:QueryDataGrid ID="QueryDataGrid1" runat="server" AutoGenerateColumns="false">
      <Columns>
        <asp:TemplateColumn><ItemTemplate><asp:HyperLink runat="server" Visible='<%# openNewWindowString %>' Target="_blank" NavigateUrl='<%# GetTargetPath() + Eval("IDPath") %>' Text='<%# Eval("NodeName") %>' /><asp:HyperLink runat="server" Visible='<%# dontopenNewWindowString %>' Target="desktop" NavigateUrl='<%# GetTargetPath() + Eval("IDPath") %>' Text='<%# Eval("NodeName") %>' /></ItemTemplate></asp:TemplateColumn>
        <asp:BoundColumn DataField="ClassDisplayName" />
        <asp:BoundColumn DataField="ModifiedWhen" />
        <asp:BoundColumn DataField="StepDisplayName" />
      </Columns>
    </cms:QueryDataGrid>
  </form>
</body>
</html>
