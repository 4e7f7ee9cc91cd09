<%@ Application Inherits="ControlsExamplesVB.Global" Language="C#" %>
