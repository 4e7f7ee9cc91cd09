<%@ Application Language="C#" Inherits="Kentico.CMS.SyncWebService.Global" %>
