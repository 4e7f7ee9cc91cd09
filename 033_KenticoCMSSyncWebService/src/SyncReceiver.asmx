<%@ WebService Language="C#" Class="Kentico.CMS.SyncWebService.SyncServer" %>
