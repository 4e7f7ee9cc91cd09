<%@ Application Language="C#" Inherits="APIExamplesVB.Global" %>
