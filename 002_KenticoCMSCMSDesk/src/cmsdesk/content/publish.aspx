<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.Publish" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>Publish</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Literal ID="ltlSetModeScript" runat="server" />
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Label ID="lblInfo" runat="server" />
    <asp:Label ID="lblError" runat="server" />
    <asp:Panel ID="pnlMain" runat="server">
      <asp:Label ID="lblWorkflowSteps" runat="server" />
      <asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="false">
        <Columns>
          <asp:TemplateColumn />
          <asp:BoundColumn DataField="StepOrder" />
          <asp:BoundColumn DataField="StepDisplayName" />
        </Columns>
      </asp:DataGrid>
      <asp:Panel ID="pnlForm" runat="server">
        <asp:Label ID="lblComment" runat="server" />
        <asp:TextBox ID="txtComment" runat="server" />
        <asp:CheckBox ID="chkSendMail" runat="server" />
        <asp:Label ID="lblSendMail" runat="server" />
        <asp:Panel ID="pnlSubmitToApprove" runat="server">
          <asp:Button ID="btnSubmitToApprove" runat="server" />
        </asp:Panel>
        <asp:Panel ID="pnlApprove" runat="server">
          <asp:Label ID="lblApprove" runat="server" />
          <asp:Button ID="btnApprove" runat="server" />
          <asp:Button ID="btnReject" runat="server" />
        </asp:Panel>
        <asp:Button ID="btnCancel" runat="server" Visible="false" />
      </asp:Panel>
      <asp:Label ID="lblWorkflowHistory" runat="server" />
      <asp:DataGrid ID="DataGrid2" runat="server" AutoGenerateColumns="false">
        <Columns>
          <asp:BoundColumn DataField="ApprovedWhen" />
          <asp:BoundColumn DataField="StepDisplayName" />
          <asp:BoundColumn DataField="FullName" />
          <asp:BoundColumn DataField="Comment" />
          <asp:TemplateColumn />
        </Columns>
      </asp:DataGrid>
    </asp:Panel>
  </form>
</body>
</html>
