Option Strict On

Imports System.Xml
Imports System.IO

''' <summary>
''' Summary of Functions.
''' </summary>
Public Class Functions

    #Region "Directory functions"

    ''' <summary>
    ''' Ensures that the given disk path exists.
    ''' </summary>
    ''' <param name="path">Complete path</param>
    Public Shared Sub EnsureDiskPath(ByVal path As String)
        ' The last segment after the final backslash is treated as a file name and is never
        ' created. With no backslash at all, LastIndexOf returns -1 and Substring throws.
        Dim strToCheck As String
        Dim i As Integer

        ' Get the directory path
        Dim dName As String = path.Substring(0, path.LastIndexOf("\"))
        Dim arr As String() = dName.Split("\"c)

        strToCheck = arr(0)
        ' Starts at 1, so the root segment is never checked or created. For example,
        ' "C:\a\b\f.txt" checks "C:\a" and then "C:\a\b".
        For i = 1 To arr.GetUpperBound(0)
            strToCheck &= "\" & arr(i)

            ' Lokalni cesta neexistuje - vytvorit adresar
            If Not Directory.Exists(strToCheck) Then
                Directory.CreateDirectory(strToCheck)
            End If
        Next
    End Sub

    #End Region


    #Region "Database functions"

    ''' <summary>
    ''' Tests the db connection.
    ''' </summary>
    ''' <param name="authenticationMode">Authentication Mode</param>
    ''' <param name="serverName">Server Name</param>
    ''' <param name="databaseName">Database Name</param>
    ''' <param name="userName">Name of the user</param>
    ''' <param name="password">Password</param>
    Public Shared Function TestConnection(ByVal authenticationMode As SQLServerAuthenticationModeEnum, ByVal serverName As String, ByVal databaseName As String, ByVal userName As String, ByVal password As String) As String
        Dim conn As New System.Data.SqlClient.SqlConnection
        Dim message As String = ""

        ' Any failure, including a bad connection string, comes back as text instead of an
        ' exception. An empty string means success.
        Try
            conn.ConnectionString = Functions.GetConnectionString(authenticationMode, serverName, databaseName, userName, password)
            conn.Open()
            conn.Close()
        Catch ex As Exception
            message = ex.Message
        End Try

        Return message
    End Function

    ''' <summary>
    ''' Checks if the specified database exists.
    ''' </summary>
    ''' <param name="authenticationMode">Authentication Mode</param>
    ''' <param name="serverName">Server Name</param>
    ''' <param name="databaseName">Database Name</param>
    ''' <param name="userName">Name of the user</param>
    ''' <param name="password">Password</param>
    ''' <returns>An error message if the database exists or cannot be checked, an empty string otherwise.</returns>
    Public Shared Function DatabaseExists(ByVal authenticationMode As SQLServerAuthenticationModeEnum, ByVal serverName As String, ByVal databaseName As String, ByVal userName As String, ByVal password As String) As String
        Dim conn As New System.Data.SqlClient.SqlConnection
        ' The server's sysdatabases view lists every database, so the query runs against
        ' master. This lets the check work when the target database is absent.
        Dim cmdExists As New System.Data.SqlClient.SqlCommand("SELECT Count(name) FROM sysdatabases WHERE name = @name", conn)
        ' Nothing is sent as an empty name, so the parameter always carries a value.
        cmdExists.Parameters.AddWithValue("@name", If(databaseName, ""))

        Dim message As String = ""

        Try
            ' The connection goes to master rather than databaseName, because the target may
            ' not exist yet.
            conn.ConnectionString = Functions.GetConnectionString(authenticationMode, serverName, "master", userName, password)
            conn.Open()

            Dim exists As Integer = CInt(cmdExists.ExecuteScalar)

            ' A non-empty result means either the database exists or the check failed. The two
            ' cases differ only in the message text.
            If exists > 0 Then
                message = ResMan.GetString("Functions.ErrorDatabaseExists")
            End If
            conn.Close()
        Catch ex As Exception
            message = ResMan.GetString("Functions.ErrorDatabaseNameText") & " " & ex.Message
        End Try

        Return message
    End Function

    ''' <summary>
    ''' Creates a connection string to SQL Server.
    ''' </summary>
    ''' <param name="authenticationMode">Authentication Mode</param>
    ''' <param name="serverName">Server Name</param>
    ''' <param name="databaseName">Database Name</param>
    ''' <param name="userName">Name of the user</param>
    ''' <param name="password">Password</param>
    Public Shared Function GetConnectionString(ByVal authenticationMode As SQLServerAuthenticationModeEnum, ByVal serverName As String, ByVal databaseName As String, ByVal userName As String, ByVal password As String) As String
        ' userName and password are used only in SQL Server mode. Otherwise the Windows
        ' identity of the process logs in. For example, server "." and database "master" give
        ' "Persist Security Info=False;Integrated Security=SSPI;database=master;server=.;".
        If authenticationMode = SQLServerAuthenticationModeEnum.SQLServerAuthentication Then
            Return "Persist Security Info=False;database=" & databaseName & ";server=" & serverName & ";user id=" & userName & ";password=" & password & ";"
        Else
            Return "Persist Security Info=False;Integrated Security=SSPI;database=" & databaseName & ";server=" & serverName & ";"
        End If
    End Function

    #End Region


    ''' <summary>
    ''' Loads the specified file and replaces the given pattern by replacement string.
    ''' </summary>
    ''' <param name="filePath">File to load</param>
    ''' <param name="what">Pattern to be replaced</param>
    ''' <param name="replaceWith">Replacement string</param>
    Public Shared Sub ReplaceInFile(ByVal filePath As String, ByVal what As String, ByVal replaceWith As String)
        Dim oReader As StreamReader = File.OpenText(filePath)

        ' Open the file and read its content
        Dim fileContent As String = oReader.ReadToEnd()
        ' The reader is closed before the same path is deleted and reopened for writing.
        oReader.Close()

        ' Replace the string and save the file
        fileContent = Replace(fileContent, what, replaceWith)
        File.Delete(filePath)

        ' StreamWriter writes UTF-8 whatever the original encoding was.
        Dim oWriter As New StreamWriter(filePath)
        oWriter.Write(fileContent)
        oWriter.Close()
    End Sub

    ''' <summary>
    ''' Updates the WEBInfo.xml file.
    ''' </summary>
    ''' <param name="filePath">Path to the file</param>
    ''' <param name="newUrl">New url</param>
    Public Shared Sub UpdateWebInfo(ByVal filePath As String, ByVal newUrl As String)
        Dim oXml As New XmlDocument

        oXml.Load(filePath)

        ' The file needs a root VisualStudioUNCWeb with a Web child that has a URLPath
        ' attribute. If either is missing, the next line throws NullReferenceException.
        Dim pathNode As XmlNode = oXml.SelectSingleNode("/VisualStudioUNCWeb/Web")

        pathNode.Attributes("URLPath").InnerText = newUrl

        oXml.Save(filePath)
    End Sub

    ''' <summary>
    ''' Updates the output path of all config nodes in the specified file.
    ''' </summary>
    ''' <param name="filePath">Path to the file</param>
    ''' <param name="newPath">New path</param>
    Public Shared Sub UpdateOutputPath(ByVal filePath As String, ByVal newPath As String)
        Dim oXml As New XmlDocument

        oXml.Load(filePath)

        Dim configNode As XmlNode
        ' Matches config elements at any depth. Each must have an OutputPath attribute or a
        ' NullReferenceException is thrown. With no matches, the file is saved unchanged.
        For Each configNode In oXml.SelectNodes("//config")

            configNode.Attributes("OutputPath").InnerText = newPath

        Next

        oXml.Save(filePath)
    End Sub
End Class
