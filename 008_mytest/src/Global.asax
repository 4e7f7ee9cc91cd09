<%@ Application Language="C#" Inherits="mytest.Global" %>
