<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.Listing" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>Listing</title>
  <script type="text/javascript">
    function unfold(idpath) { parent.frames['header'].SelectNodeWithoutSelectingMode(idpath); parent.frames['tree'].SelectNode(idpath); }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Label ID="lblRedirect" runat="server" />
    <cms:QueryDataGrid ID="QueryDataGrid1" runat="server" />
    <asp:Label ID="lblSearchFor" runat="server" />
    <asp:TextBox ID="txtSearchFor" runat="server" />
    <asp:Button ID="btnSearch" runat="server" />
    <asp:ImageButton ID="ImageButton1" runat="server" ImageUrl="~/cmsdesk/Design/Icons/blank.gif" />
    <asp:Label ID="Label1" runat="server" />
    <asp:Literal ID="ltlScript" runat="server" />
    <cms:CMSDataGrid ID="CMSDataGrid1" runat="server" AutoGenerateColumns="false">
      <Columns>
        <asp:TemplateColumn><ItemTemplate><asp:LinkButton ID="UnfoldButton" runat="server" CommandName="Unfold" Text='<%# Eval("NodeName") %>' /></ItemTemplate></asp:TemplateColumn>
        <asp:BoundColumn DataField="ClassDisplayName" />
        <asp:BoundColumn DataField="ModifiedWhen" />
        <asp:ButtonColumn CommandName="Select" Text="&gt;" />
        <asp:BoundColumn DataField="IDPath" Visible="false" />
      </Columns>
    </cms:CMSDataGrid>
  </form>
</body>
</html>
