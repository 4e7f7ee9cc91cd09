<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.EditCountry" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<%@ Register TagPrefix="form" Namespace="Kentico.CMS.Form" Assembly="Kentico.CMS.Form" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>EditCountry</title>
  <script type="text/javascript">
    function ConfirmDelete() { return confirm(document.getElementById('confirmationText').value); }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Label ID="lblInfo" runat="server" />
    <form:DataForm ID="DataForm1" runat="server" />
    <asp:Literal ID="ltlScript" runat="server" />
    <asp:PlaceHolder ID="plcStates" runat="server">
    <asp:Button ID="btnNew" runat="server" />
    <asp:Literal ID="ltlConfirmScript" runat="server" />
    <cms:QueryDataGrid ID="QueryDataGrid1" runat="server" AutoGenerateColumns="false" OnDeleteCommand="DeleteItem" QueryName="com.state.selectlist">
      <Columns>
        <asp:TemplateColumn><ItemTemplate><asp:ImageButton ID="btnDelete" runat="server" CommandName="Delete" CommandArgument='<%# Eval("StateID") %>' ImageUrl="~/cmsdesk/Design/Controls/Grid/delete.gif" AlternateText="Delete" /> <asp:HyperLink ID="lnkEdit" runat="server" NavigateUrl='<%# "EditState.aspx?id=" + Eval("StateID") %>' ImageUrl="~/cmsdesk/Design/Controls/Grid/edit.gif" Text="Edit" ToolTip='<%# editHint %>' /></ItemTemplate></asp:TemplateColumn>
        <asp:BoundColumn DataField="StateName" />
      </Columns>
    </cms:QueryDataGrid>
    </asp:PlaceHolder>
  </form>
</body>
</html>
