<%@ Application Language="C#" Inherits="WebProjectCS.Global" %>
