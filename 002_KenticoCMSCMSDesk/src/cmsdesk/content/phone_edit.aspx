<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.Phone_Edit" %>
<%@ Register TagPrefix="FTB" Namespace="FreeTextBoxControls" Assembly="FreeTextBox" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>Phone_Edit</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" Text="Mobile phone" />
    <asp:Label ID="lblInfo" runat="server" />
    <asp:Label ID="lblError" runat="server" />
    <asp:Label ID="lblPhoneName" runat="server" Text="Phone name:" />
    <asp:Label ID="lblPhoneMainPoints" runat="server" Text="Main points:" />
    <asp:Label ID="lblPhoneDescription" runat="server" Text="Description:" />
    <asp:Label ID="lblPhonePhotoPath" runat="server" Text="Photo:" />
    <asp:Label ID="lblPhoneWeight" runat="server" Text="Weight (g):" />
    <asp:Label ID="lblPhoneStandByHours" runat="server" Text="Stand-by time (hours):" />
    <asp:Label ID="lblPhoneTalkTimeHours" runat="server" Text="Talk time (hours):" />
    <asp:Label ID="lblPhoneHasCamera" runat="server" Text="Camera:" />
    <asp:Label ID="lblPhoneHasGPRS" runat="server" Text="GPRS:" />
    <asp:Label ID="lblPhoneHasBlootooth" runat="server" Text="Bluetooth:" />
    <asp:Button ID="btnOK" runat="server" Text="OK" />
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
    <asp:Label ID="lblPhonePrice" runat="server" Text="Price:" />
    <asp:TextBox ID="txtPhonePrice" runat="server" />
  </form>
</body>
</html>
