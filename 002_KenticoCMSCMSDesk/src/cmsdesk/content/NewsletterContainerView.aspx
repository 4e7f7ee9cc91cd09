<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.NewsletterContainerView" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>NewsletterContainerView</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <cms:QueryDataGrid ID="QueryDataGrid1" runat="server" AutoGenerateColumns="false">
      <Columns>
        <asp:BoundColumn DataField="NewsletterName" />
        <asp:BoundColumn DataField="IssuesCount" />
        <asp:BoundColumn DataField="SubscribersCount" />
      </Columns>
    </cms:QueryDataGrid>
  </form>
</body>
</html>
