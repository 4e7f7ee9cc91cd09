<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.PageTemplateEdit" %>
<%@ Register TagPrefix="FCKeditorV2" Namespace="Kentico.FCKeditorV2" Assembly="Kentico.FCKeditorV2" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>PageTemplateEdit</title>
  <script type="text/javascript">
    function Cancel() { location.href = 'PageTemplateList.aspx'; }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Label ID="lblError" runat="server" />
    <asp:Label ID="lblInfo" runat="server" />
    <asp:Label ID="lblPageTemplateName" runat="server" />
    <asp:Label ID="lblPageTemplateFileName" runat="server" />
    <asp:Button ID="btnOK" runat="server" />
    <asp:Button ID="btnCancel" runat="server" />
    <asp:Literal ID="ltlScript" runat="server" />
    <asp:Label ID="lblPageTemplateDescription" runat="server" />
    <asp:TextBox ID="txtPageTemplateName" runat="server" />
    <asp:TextBox ID="txtPageTemplateFileName" runat="server" />
    <FCKeditorV2:FCKeditor ID="txtPageTemplateDescription" runat="server" />
  </form>
</body>
</html>
