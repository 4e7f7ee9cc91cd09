<%@ Page Language="C#" AutoEventWireup="false" Inherits="mytest.example2" %>
<%@ Register TagPrefix="skm" Namespace="Kentico.CMS.skmMenuControl" Assembly="Kentico.CMS.skmMenuControl" %>
<html>
<head><title>example2</title></head>
<body>
    <form id="Form1" method="post" runat="server">
        <skm:Menu id="Menu1" runat="server" />
    </form>
</body>
</html>
