<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.SubscriberList" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>SubscriberList</title>
  <script type="text/javascript">
    function ConfirmDelete() { return confirm(document.getElementById('confirmationText').value); }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Button ID="btnNew" runat="server" />
    <asp:Label ID="lblHeader" runat="server" />
    <cms:QueryDataGrid ID="QueryDataGrid1" runat="server" AutoGenerateColumns="false" OnDeleteCommand="DeleteItem">
      <Columns>
        <asp:TemplateColumn><ItemTemplate><asp:ImageButton ID="btnDelete" runat="server" CommandName="Delete" CommandArgument='<%# Eval("SubscriberID") %>' ImageUrl="~/cmsdesk/Design/Controls/Grid/delete.gif" AlternateText="Delete" /> <asp:HyperLink ID="lnkEdit" runat="server" NavigateUrl='<%# "EditSubscriber.aspx?id=" + Eval("SubscriberID") %>' ImageUrl="~/cmsdesk/Design/Controls/Grid/edit.gif" Text="Edit" ToolTip='<%# editHint %>' /> <asp:HyperLink ID="lnkNewsletters" runat="server" NavigateUrl='<%# "EditNewsletters.aspx?subscriberid=" + Eval("SubscriberID") %>' ImageUrl="~/cmsdesk/Design/Controls/Grid/newsletters.gif" Text="Newsletters" ToolTip='<%# newslettersHint %>' /></ItemTemplate></asp:TemplateColumn>
        <asp:BoundColumn DataField="SubscriberFullName" />
        <asp:BoundColumn DataField="SubscriberEmail" />
        <asp:BoundColumn DataField="SubscriberFirstName" />
        <asp:BoundColumn DataField="SubscriberLastName" />
      </Columns>
    </cms:QueryDataGrid>
    <asp:Literal ID="ltlConfirmScript" runat="server" />
  </form>
</body>
</html>
