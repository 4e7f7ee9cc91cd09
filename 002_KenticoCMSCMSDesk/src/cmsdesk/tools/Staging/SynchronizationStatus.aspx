<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.SynchronizationStatus" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>SynchronizationStatus</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <cms:QueryDataGrid ID="QueryDataGrid1" runat="server" AutoGenerateColumns="false">
      <Columns>
        <asp:BoundColumn DataField="ServerName" />
        <asp:BoundColumn DataField="SyncTimeStamp" />
        <asp:TemplateColumn><ItemTemplate><%# GetResult(Eval("SyncErrorMessage")) %></ItemTemplate></asp:TemplateColumn>
      </Columns>
    </cms:QueryDataGrid>
  </form>
</body>
</html>
