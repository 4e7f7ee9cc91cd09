<%@ Control Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.BizFormField" %>
<asp:CheckBox ID="chkField" runat="server" />
<asp:Label ID="lblField" runat="server" />
