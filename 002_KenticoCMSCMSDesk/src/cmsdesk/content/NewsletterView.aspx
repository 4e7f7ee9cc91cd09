<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.NewsletterView" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>NewsletterView</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <cms:QueryDataGrid ID="QueryDataGrid1" runat="server" AutoGenerateColumns="false">
      <Columns>
        <asp:BoundColumn DataField="NewsletterSubject" />
        <asp:BoundColumn DataField="NewsletterSentEmails" />
        <asp:BoundColumn DataField="NewsletterUnsubscriptions" />
        <asp:TemplateColumn><ItemTemplate><%# GetStatus(Eval("NewsletterIssueID"), Eval("FailedCount"), Eval("NewsletterTimeReleased")) %></ItemTemplate></asp:TemplateColumn>
      </Columns>
    </cms:QueryDataGrid>
  </form>
</body>
</html>
