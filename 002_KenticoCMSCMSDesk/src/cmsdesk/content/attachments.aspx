<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.Attachments" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>Attachments</title>
  <script type="text/javascript">
    function ConfirmDelete() { return confirm(document.getElementById('confirmationText').value); }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Literal ID="ltlConfirmScript" runat="server" />
    <asp:Panel ID="pnlFiles" runat="server">
      <asp:Label ID="lblUpload" runat="server" />
      <input type="file" id="upload" runat="server" />
      <asp:Button ID="btnSave" runat="server" />
      <cms:CMSDataGrid ID="CMSDataGrid1" runat="server" SelectNodesPathType="IDPath" SelectNodesClassName="cms.file" AutoGenerateColumns="false">
        <Columns>
          <asp:TemplateColumn><ItemTemplate><%# Eval("FileName") %></ItemTemplate></asp:TemplateColumn>
          <asp:TemplateColumn>
            <ItemTemplate><asp:LinkButton ID="selectButton" runat="server" CommandName="Edit" Text='<%# Eval("NodeName") %>' /></ItemTemplate>
            <EditItemTemplate><asp:TextBox ID="txtFileName" runat="server" /><asp:Label ID="lblFileExtension" runat="server" /> <asp:LinkButton ID="updateButton" runat="server" CommandName="Update" Text="OK" /> <asp:LinkButton ID="cancelButton" runat="server" CommandName="Cancel" Text="Cancel" /></EditItemTemplate>
          </asp:TemplateColumn>
          <asp:TemplateColumn><ItemTemplate><asp:LinkButton ID="deleteButton" runat="server" CommandName="Delete" /></ItemTemplate></asp:TemplateColumn>
          <asp:BoundColumn DataField="IDPath" Visible="false" />
        </Columns>
      </cms:CMSDataGrid>
    </asp:Panel>
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Label ID="lblInfo" runat="server" />
    <asp:Label ID="lblError" runat="server" />
  </form>
</body>
</html>
