<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.TransformationEdit" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>TransformationEdit</title>
  <script type="text/javascript">
    function Cancel(classId) { location.href = 'TransformationList.aspx?classid=' + classId; }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Button ID="btnUseDefault" runat="server" />
    <asp:Label ID="lblTransformationType" runat="server" />
    <asp:RadioButton ID="radioXSLTTransformation" runat="server" GroupName="TransformationType" />
    <asp:RadioButton ID="radioASCXTransformation" runat="server" GroupName="TransformationType" />
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Label ID="lblError" runat="server" />
    <asp:Label ID="lblInfo" runat="server" />
    <asp:Button ID="btnOK" runat="server" />
    <asp:Button ID="btnCancel" runat="server" />
    <asp:Literal ID="ltlScript" runat="server" />
    <asp:Label ID="lblTransformationName" runat="server" />
    <asp:TextBox ID="txtTransformationName" runat="server" />
    <asp:Label ID="lblTransformationText" runat="server" />
    <asp:TextBox ID="txtTransformation" runat="server" TextMode="MultiLine" />
  </form>
</body>
</html>
