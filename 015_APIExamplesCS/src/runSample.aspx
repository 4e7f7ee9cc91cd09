<%@ Page Language="C#" AutoEventWireup="false" Inherits="APIExamplesCS.runSample" %>
<html>
<head><title>API examples</title></head>
<body>
    <form id="form1" runat="server">
        <h3><asp:Label ID="lblHeader" runat="server" /></h3>
        <asp:Literal ID="ltlResult" runat="server" />
    </form>
</body>
</html>
