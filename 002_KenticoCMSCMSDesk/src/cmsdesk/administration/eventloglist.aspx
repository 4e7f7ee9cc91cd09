<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.EventLogList" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>EventLogList</title>
  <script type="text/javascript">
    function ConfirmDelete() { return confirm(document.getElementById('confirmationText').value); }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <cms:BasicDataGrid ID="BasicDataGrid1" runat="server" AutoGenerateColumns="false">
      <Columns>
        <asp:BoundColumn DataField="EventID" />
        <asp:BoundColumn DataField="EventType" />
        <asp:BoundColumn DataField="EventTime" />
        <asp:BoundColumn DataField="Source" />
        <asp:BoundColumn DataField="EventCode" />
        <asp:BoundColumn DataField="UserName" />
        <asp:BoundColumn DataField="IPAddress" />
      </Columns>
    </cms:BasicDataGrid>
    <asp:Label ID="lblEventType" runat="server" />
    <asp:Label ID="lblUserName" runat="server" />
    <asp:Label ID="lblNodeName" runat="server" />
    <asp:TextBox ID="txtUserName" runat="server" />
    <asp:TextBox ID="txtNodeName" runat="server" />
    <asp:DropDownList ID="lstEventType" runat="server" />
    <asp:Button ID="btnClear" runat="server" />
    <asp:Literal ID="ltlConfirmScript" runat="server" />
    <asp:Button ID="btnFilter" runat="server" />
    <asp:Label ID="lblEventCode" runat="server" />
    <asp:TextBox ID="txtEventCode" runat="server" />
  </form>
</body>
</html>
