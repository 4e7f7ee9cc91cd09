<%@ Control Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.HelpIcon" %>
<asp:HyperLink ID="lnkHelp" runat="server" />
<asp:Literal ID="ltlHelp" runat="server" />
