<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.Phone_Edit" %>
<%@ Register TagPrefix="FTB" Namespace="FreeTextBoxControls" Assembly="FreeTextBox" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>Phone_Edit</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Label ID="lblInfo" runat="server" />
    <asp:Label ID="lblError" runat="server" />
    <asp:Label ID="lblPhoneName" runat="server" />
    <asp:Label ID="lblPhoneMainPoints" runat="server" />
    <asp:Label ID="lblPhoneDescription" runat="server" />
    <asp:Label ID="lblPhonePhotoPath" runat="server" />
    <asp:Label ID="lblPhoneWeight" runat="server" />
    <asp:Label ID="lblPhoneStandByHours" runat="server" />
    <asp:Label ID="lblPhoneTalkTimeHours" runat="server" />
    <asp:Label ID="lblPhoneHasCamera" runat="server" />
    <asp:Label ID="lblPhoneHasGPRS" runat="server" />
    <asp:Label ID="lblPhoneHasBlootooth" runat="server" />
    <asp:Button ID="btnOK" runat="server" />
    <asp:Literal ID="ltlScript" runat="server" />
    <asp:CheckBox ID="chkPhoneHasCamera" runat="server" />
    <asp:CheckBox ID="chkPhoneHasGPRS" runat="server" />
    <asp:CheckBox ID="chkPhoneHasBluetooth" runat="server" />
    <asp:TextBox ID="txtPhoneName" runat="server" />
    <FTB:FreeTextBox ID="txtPhoneMainPoints" runat="server" />
    <FTB:FreeTextBox ID="txtPhoneDescription" runat="server" />
    <asp:TextBox ID="txtPhoneWeight" runat="server" />
    <asp:TextBox ID="txtPhoneStandByHours" runat="server" />
    <asp:TextBox ID="txtPhoneTalkTimeHours" runat="server" />
    <input type="file" id="upload" runat="server" />
    <asp:Image ID="imgPhonePhoto" runat="server" />
    <asp:Label ID="lblPhonePrice" runat="server" />
    <asp:TextBox ID="txtPhonePrice" runat="server" />
  </form>
</body>
</html>
