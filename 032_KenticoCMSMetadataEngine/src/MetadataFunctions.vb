' Resolves the folder where metadata is stored by reading the CMSMetadataFolder app setting,
' falling back to "metadata" when it is absent or empty. During a web request the value is mapped
' to a physical server path; outside one it is returned unchanged.
Imports System
Imports System.Web
Imports System.Configuration


Namespace Kentico.CMS.MetadataEngine
''' <summary>
''' Metadata structures functions.
''' </summary>
Public Class MetadataFunctions

#Region "Methods"

    ''' <summary>
    ''' Returns real metadata path.
    ''' </summary>
    Public Overloads Shared Function GetMetadataPath() As String

        Dim siteDataPath As String = Nothing


        If ConfigurationSettings.AppSettings("CMSMetadataFolder") Is Nothing Then
            siteDataPath = "metadata"
        Else
            siteDataPath = ConfigurationSettings.AppSettings("CMSMetadataFolder")
        End If

        If siteDataPath = "" Then
            siteDataPath = "metadata"
        End If

        ' If in web context remap path
        If (HttpContext.Current IsNot Nothing) Then
            ' A value with no leading ~ or / is mapped relative to the current request's
            ' directory.
            siteDataPath = HttpContext.Current.Server.MapPath(siteDataPath)
        End If

        Return siteDataPath

    End Function

#End Region

End Class
End Namespace
