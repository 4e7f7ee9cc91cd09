<%@ Page Language="C#" AutoEventWireup="false" Inherits="mytest._default" %>
<html>
<head><title>mytest</title></head>
<body>
    <form id="Form1" method="post" runat="server">
        <a href="example1.aspx">Example 1: menu built in code</a><br>
        <a href="example2.aspx">Example 2: menu read from menu.xml</a>
    </form>
</body>
</html>
