<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.EditBizForm" %>
<%@ Register TagPrefix="uc" TagName="BizFormDesigner" Src="~/cmsdesk/tools/BizForms/BizFormDesigner.ascx" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>EditBizForm</title>
  <script type="text/javascript">
    function ConfirmDelete() { return confirm(document.getElementById('confirmationText').value); }
    function EditField(formId, field) { location.href = 'EditBizFormField.aspx?id=' + formId + '&field=' + field; }
    function GoBack() { location.href = 'BizFormList.aspx'; }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Label ID="lblInfo" runat="server" />
    <asp:Label ID="lblError" runat="server" />
    <asp:Panel ID="pnlFields" runat="server">
      <asp:Label ID="FormFieldsSubTitle" runat="server" />
      <asp:Button ID="btnAddField" runat="server" />
      <uc:BizFormDesigner ID="BizFormDesigner1" runat="server" />
    </asp:Panel>
    <asp:Label ID="lblFormDisplayName" runat="server" />
    <asp:TextBox ID="txtFormDisplayName" runat="server" />
    <asp:Label ID="lblFormName" runat="server" />
    <asp:TextBox ID="txtFormName" runat="server" />
    <asp:Label ID="lblFormTableName" runat="server" />
    <asp:TextBox ID="txtFormTableName" runat="server" />
    <asp:CheckBox ID="chkFormSendData" runat="server" />
    <asp:Label ID="lblFormSendData" runat="server" />
    <asp:Label ID="lblFormAction" runat="server" />
    <asp:RadioButton ID="radFormAction1" runat="server" />
    <asp:RadioButton ID="radFormAction2" runat="server" />
    <asp:RadioButton ID="radFormAction3" runat="server" />
    <asp:RadioButton ID="radFormAction4" runat="server" />
    <asp:Button ID="btnOK" runat="server" />
    <asp:Button ID="btnCancel" runat="server" />
    <asp:Literal ID="ltlScript" runat="server" />
    <asp:Label ID="lblFormSendFromEmail" runat="server" />
    <asp:TextBox ID="txtFormSendFromEmail" runat="server" />
    <asp:Label ID="lblFormSendToEmail" runat="server" />
    <asp:TextBox ID="txtFormSendToEmail" runat="server" />
    <asp:Label ID="lblFormDisplayText" runat="server" />
    <asp:TextBox ID="txtFormDisplayText" runat="server" />
    <asp:Label ID="lblFormRedirectToUrl" runat="server" />
    <asp:TextBox ID="txtFormRedirectToUrl" runat="server" />
    <asp:Label ID="lblFormClearAfterSave" runat="server" />
    <asp:Label ID="lblFormNoAction" runat="server" />
    <asp:PlaceHolder ID="plcInsertInfo" runat="server">
      <asp:Label ID="lblInsertInfo" runat="server" />
    </asp:PlaceHolder>
    <asp:Literal ID="ltlConfirmScript" runat="server" />
  </form>
</body>
</html>
