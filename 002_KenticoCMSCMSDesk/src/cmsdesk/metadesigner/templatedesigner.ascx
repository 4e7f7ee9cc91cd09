<%@ Control Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.TemplateDesigner" %>
<asp:Label ID="lblAttributes" runat="server" />
<asp:Label ID="lblProperties" runat="server" />
<asp:ListBox ID="lstAttributes" runat="server" AutoPostBack="True" />
<asp:ImageButton ID="btnUpAttribute" runat="server" ImageUrl="~/cmsdesk/Design/Icons/blank.gif" />
<asp:ImageButton ID="btnDownAttribute" runat="server" ImageUrl="~/cmsdesk/Design/Icons/blank.gif" />
<asp:ImageButton ID="btnNewAttribute" runat="server" ImageUrl="~/cmsdesk/Design/Icons/blank.gif" />
<asp:ImageButton ID="btnDeleteAttribute" runat="server" ImageUrl="~/cmsdesk/Design/Icons/blank.gif" />
<asp:Label ID="lblAttributeName" runat="server" />
<asp:Label ID="lblAttributeType" runat="server" />
<asp:Label ID="lblAttributeSize" runat="server" />
<asp:Label ID="lblAttributeAllowEmpty" runat="server" />
<asp:CheckBox ID="chkDisplayInForm" runat="server" AutoPostBack="True" />
<asp:Panel ID="pnlDisplayInForm" runat="server">
      <asp:Label ID="lblFieldType" runat="server" />
      <asp:ListBox ID="lstFieldType" runat="server" AutoPostBack="True" />
      <asp:TextBox ID="txtFieldCaption" runat="server" />
      <asp:TextBox ID="txtDescription" runat="server" />
      <asp:Label ID="lblFieldCaption" runat="server" />
      <asp:Label ID="lblFieldDescription" runat="server" />
    </asp:Panel>
<asp:TextBox ID="txtAttributeName" runat="server" />
<asp:TextBox ID="txtAttributeSize" runat="server" />
<asp:ListBox ID="lstAttributeType" runat="server" AutoPostBack="True" />
<asp:CheckBox ID="chkAllowEmpty" runat="server" />
<asp:Button ID="btnOK" runat="server" />
<asp:Label ID="lblErrorMessage" runat="server" />
<asp:Label ID="lblInfo" runat="server" />
<asp:Literal ID="ltlConfirmText" runat="server" />
<asp:Literal ID="ltlScript" runat="server" />
<asp:Panel ID="pnlTextAreaSettings" runat="server">
      <asp:Label ID="lblTextAreaCols" runat="server" />
      <asp:Label ID="lblTextAreaRows" runat="server" />
      <asp:TextBox ID="txtTextAreaRows" runat="server" />
      <asp:TextBox ID="txtTextAreaCols" runat="server" />
      <asp:Label ID="lblTextAreaSize" runat="server" />
      <asp:TextBox ID="txtTextAreaSize" runat="server" />
    </asp:Panel>
<asp:Panel ID="pnlHTMLAreaSettings" runat="server">
      <asp:Label ID="lblHTMLAreaWidth" runat="server" />
      <asp:Label ID="lblHTMLAreaHeight" runat="server" />
      <asp:TextBox ID="txtHTMLAreaWidth" runat="server" />
      <asp:TextBox ID="txtHTMLAreaHeight" runat="server" />
      <asp:Label ID="lblHTMLAreaSize" runat="server" />
      <asp:TextBox ID="txtHTMLAreaSize" runat="server" />
    </asp:Panel>
<asp:Panel ID="pnlDropDownListSettings" runat="server">
      <asp:RadioButton ID="radDropDownListOptions" runat="server" />
      <asp:RadioButton ID="radDropDownListSQL" runat="server" />
      <asp:TextBox ID="txtDropDownListOptions" runat="server" />
    </asp:Panel>
<asp:Panel ID="pnlCalendarSettings" runat="server">
      <asp:CheckBox ID="chkCalendarSettingsEditTime" runat="server" />
    </asp:Panel>
<asp:Panel ID="pnlUserControlSettings" runat="server">
      <asp:Label ID="lblUserControlSettingsName" runat="server" />
      <asp:TextBox ID="txtUserControlSettingsName" runat="server" />
    </asp:Panel>
<asp:Label ID="lblDefaultValue" runat="server" />
<asp:TextBox ID="txtDefaultValue" runat="server" />
<asp:Panel ID="pnlMultipleChoice" runat="server">
      <asp:RadioButton ID="radMultipleChoiceOptions" runat="server" />
      <asp:RadioButton ID="radMultipleChoiceSQL" runat="server" />
      <asp:TextBox ID="txtMultipleChoiceOptions" runat="server" />
    </asp:Panel>
