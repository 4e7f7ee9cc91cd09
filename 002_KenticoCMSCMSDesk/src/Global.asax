<%@ Application Language="C#" Inherits="Kentico.CMS.CMSDesk.Global" %>
