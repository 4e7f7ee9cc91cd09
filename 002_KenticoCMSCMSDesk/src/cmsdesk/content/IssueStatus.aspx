<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.IssueStatus" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>IssueStatus</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <cms:QueryDataGrid ID="QueryDataGrid1" runat="server" AutoGenerateColumns="false">
      <Columns>
        <asp:TemplateColumn><ItemTemplate><%# Eval("SubscriberEmail") %> <asp:Button ID="btnResend" runat="server" CommandName="Resend" CommandArgument='<%# Eval("NewsletterEmailID") %>' /></ItemTemplate></asp:TemplateColumn>
        <asp:BoundColumn DataField="NewsletterReleaseDate" />
        <asp:BoundColumn DataField="NewsletterTimeReleased" />
        <asp:BoundColumn DataField="NewsletterLastResult" />
      </Columns>
    </cms:QueryDataGrid>
  </form>
</body>
</html>
