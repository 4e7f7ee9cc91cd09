' Looks up localized installer strings through one shared ResourceManager and culture that are
' built lazily. The first GetString call loads the "WebInstaller" assembly, creates the manager
' and picks the culture. Later calls reuse both static fields.
Imports System
Imports System.Globalization
Imports System.Reflection
Imports System.Resources
Imports System.Configuration

Public Class ResMan
    Private Shared _rm As ResourceManager
    Private Shared _culture As CultureInfo


    Public Shared Function GetString(ByVal stringName As String) As String
        If _rm Is Nothing Then
            Dim myAssembly As [Assembly] = [Assembly].Load("WebInstaller")

            ' Get resourcemanager for the installer strings
            _rm = New ResourceManager("Kentico.WebInstaller.strings", myAssembly)

            Dim culture As String = "en-us"


            ' Appending "" turns a missing key into an empty string, so a missing key and an empty
            ' key both keep "en-us".
            If System.Configuration.ConfigurationSettings.AppSettings("WebInstallerCulture") & "" <> "" Then
                culture = System.Configuration.ConfigurationSettings.AppSettings("WebInstallerCulture")
            End If

            ' Get culture info from appSettings key "WebInstallerCulture"
            _culture = New CultureInfo(culture)
        End If

        Return _rm.GetString(stringName, _culture)
    End Function
End Class
