''' <summary>
''' The choices of the wizard, shared by all its steps. The steps read and write them, and the
''' deployment and the last step read them.
''' </summary>
Public Class Installer
    Public LicenseKey As String = ""
    ''' <summary>
    ''' No step asks for the server: the check connects to the local default instance with the
    ''' Windows identity of the user.
    ''' </summary>
    Public AuthenticationMode As SQLServerAuthenticationModeEnum = SQLServerAuthenticationModeEnum.WindowsAuthentication
    Public ServerName As String = "(local)"
    Public UserName As String = ""
    Public Password As String = ""
    Public DatabaseName As String = ""
    Public CreateNewDatabase As Boolean
    Public CreateDatabaseObjects As Boolean
    Public PreferredLanguage As String = "VB"
    Public CreateWebSite As Boolean = True
    ''' <summary>
    ''' Set by the deployment from the folder the web site was copied to.
    ''' </summary>
    Public CMSDeskURL As String = ""
    Public TutorialURL As String = ""
    ''' <summary>
    ''' Folder of the files to deploy: Files\VB and Files\CS beside the installer.
    ''' </summary>
    Public SourcePath As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(Installer).Assembly.Location), "Files")
End Class
