<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.Properties" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>Properties</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Label ID="lblNodeName" runat="server" />
    <asp:Label ID="lblNodeType" runat="server" />
    <asp:Label ID="lblNodeTypeValue" runat="server" />
    <asp:Label ID="lblLastModified" runat="server" />
    <asp:Label ID="lblLastModifiedValue" runat="server" />
    <asp:Label ID="lblModifiedBy" runat="server" />
    <asp:Label ID="lblModifiedByValue" runat="server" />
    <asp:Label ID="lblNodeNameValue" runat="server" />
    <asp:Label ID="lblNodeAlias" runat="server" />
    <asp:Literal ID="ltlShowAdvanced" runat="server" />
    <asp:Label ID="lblNodeIDPath" runat="server" />
    <asp:Label ID="lblNodeAliasPath" runat="server" />
    <asp:Label ID="lblNodeIDPathValue" runat="server" />
    <asp:Label ID="lblNodeAliasPathValue" runat="server" />
    <asp:Label ID="lblNodeNamePath" runat="server" />
    <asp:Label ID="lblNodeNamePathValue" runat="server" />
    <asp:TextBox ID="txtNodeAlias" runat="server" />
    <asp:Button ID="btnOK" runat="server" />
    <asp:Label ID="lblInfo" runat="server" />
    <asp:Label ID="lblError" runat="server" />
    <asp:Label ID="lblCreatedWhen" runat="server" />
    <asp:Label ID="lblCreatedBy" runat="server" />
    <asp:Label ID="lblCreatedWhenValue" runat="server" />
    <asp:Label ID="lblCreatedByValue" runat="server" />
    <asp:Label ID="lblUrlPath" runat="server" />
    <asp:TextBox ID="txtUrlPath" runat="server" />
    <asp:Literal ID="ltlScript" runat="server" />
  </form>
</body>
</html>
