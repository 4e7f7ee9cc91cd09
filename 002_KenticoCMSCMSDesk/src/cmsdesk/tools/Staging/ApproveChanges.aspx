<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.ApproveChanges" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>ApproveChanges</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <%= choose %>
    <asp:Panel ID="PanelGrid" runat="server">
    <cms:QueryDataGrid ID="QueryDataGrid1" runat="server" AutoGenerateColumns="false" DataBindByDefault="false">
      <Columns>
        <asp:TemplateColumn><ItemTemplate><asp:CheckBox ID="chkSelect" runat="server" /><asp:Literal ID="ltlTaskID" runat="server" Visible="false" Text='<%# Eval("TaskID") %>' /></ItemTemplate></asp:TemplateColumn>
        <asp:BoundColumn DataField="TaskTitle" />
        <asp:BoundColumn DataField="TaskType" />
        <asp:TemplateColumn><ItemTemplate><%# GetStatus(Eval("TaskID"), Eval("FailedCount"), Eval("NewCount"), Eval("ApprovedCount")) %></ItemTemplate></asp:TemplateColumn>
      </Columns>
    </cms:QueryDataGrid>
    <asp:Button ID="btnSyncSelected" runat="server" />
    <asp:Button ID="btnSyncAll" runat="server" />
    <asp:Button ID="btnDeleteSelected" runat="server" />
    </asp:Panel>
    <asp:Literal ID="ltlScript" runat="server" />
  </form>
</body>
</html>
