<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.EditBizFormField" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>EditBizFormField</title>
  <script type="text/javascript">
    function GoBack(formId) { location.href = 'EditBizForm.aspx?id=' + formId; }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Label ID="lblInfo" runat="server" />
    <asp:Label ID="lblError" runat="server" />
    <asp:Label ID="lblFieldDisplayName" runat="server" />
    <asp:TextBox ID="txtFieldDisplayName" runat="server" />
    <asp:Label ID="lblFieldName" runat="server" />
    <asp:TextBox ID="txtFieldName" runat="server" />
    <asp:Label ID="lblFieldType" runat="server" />
    <asp:DropDownList ID="drpFieldType" runat="server" />
    <asp:CheckBox ID="chkAllowEmpty" runat="server" />
    <asp:Label ID="lblAllowEmpty" runat="server" />
    <asp:Button ID="btnOK" runat="server" />
    <asp:Button ID="btnCancel" runat="server" />
    <asp:Literal ID="ltlScript" runat="server" />
    <asp:Panel ID="pnlCalendar" runat="server">
      <asp:Label ID="lblEditTime" runat="server" />
      <asp:CheckBox ID="chkEditTime" runat="server" />
    </asp:Panel>
    <asp:Panel ID="pnlDropDownList" runat="server">
      <asp:RadioButton ID="radOption1" runat="server" />
      <asp:Label ID="lblOption1" runat="server" />
      <asp:RadioButton ID="radOption2" runat="server" />
      <asp:Label ID="lblOption2" runat="server" />
      <asp:TextBox ID="txtContent" runat="server" />
    </asp:Panel>
    <asp:Panel ID="pnlTextBox" runat="server">
      <asp:Label ID="lblMaxLength" runat="server" />
      <asp:TextBox ID="txtMaxLength" runat="server" />
    </asp:Panel>
    <asp:Panel ID="pnlUpload" runat="server">
      <asp:Label ID="lblDirectoryPath" runat="server" />
      <asp:TextBox ID="txtDirectoryPath" runat="server" />
      <asp:Label ID="lblFileTypes" runat="server" />
      <asp:TextBox ID="txtFileTypes" runat="server" />
      <asp:Label ID="lblSendNotificationEmails" runat="server" />
      <asp:CheckBox ID="chkSendNotificationEmails" runat="server" />
    </asp:Panel>
    <asp:Label ID="lblDefaultValue" runat="server" />
    <asp:TextBox ID="txtDefaultValue" runat="server" />
  </form>
</body>
</html>
