<%@ Control Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.AbstractCustomFormControl" %>

