' Pushes staged content tasks to remote servers and records the outcome of each push. Control runs
' from RunSynchronization for all servers, to RunSynchronization for one server, to RunSyncTask
' for one task and server pair, and then to RunTaskX509 or RunTaskUsername, which send the task
' through a SyncClientProxy. Task and server rows are read through the lazily created Connection,
' and TreeProvider is handed to SyncTaskManager. An empty reply means success. Any non-empty text,
' including a caught exception message, is logged and marks the pair FAILED.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization
Imports Kentico.CMS
Imports Kentico.CMS.DataEngine
Imports Kentico.CMS.SyncWebService
Imports Kentico.CMS.TreeEngine

Namespace Kentico.CMS.SyncWebService
    
    <System.Web.Services.WebServiceBindingAttribute(Name:="SyncClientSoap", [Namespace]:="http://www.contoso.com/")>  _
    Public Class SyncClient
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Created on first read of TreeProvider unless a caller assigns one first; RunSyncTask
        ''' passes it to SyncTaskManager.
        ''' </summary>
        Private mTreeProvider As TreeProvider = Nothing
        
        ''' <summary>
        ''' Backing store for the overridable Connection property, which runs both selection
        ''' queries.
        ''' </summary>
        Protected mConnection As GeneralConnection

        ''' <summary>
        ''' Shared by every SyncClient instance and keyed by server ID.
        ''' </summary>
        Private Shared proxies As New Hashtable
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Property TreeProvider() As TreeProvider
            Get
                If mTreeProvider Is Nothing Then
                    mTreeProvider = New TreeProvider()
                End If

                Return mTreeProvider
            End Get
            Set(ByVal value As TreeProvider)
                mTreeProvider = Value
            End Set
        End Property
       
        ''' <summary>
        ''' Looks up serverId in the shared table first. When there is no entry, it builds a proxy
        ''' aimed at the ServerURL value of that CMS.SyncServer record. A Nothing result makes the
        ''' caller's next proxy access throw inside its Try, so the call ends as a failure message.
        ''' </summary>
        Private Function GetProxy(ByVal serverId As Integer) As SyncClientProxy
            Dim proxy As SyncClientProxy = proxies(serverId)
            If proxy Is Nothing Then
                Dim dc As New DataClass("CMS.SyncServer", serverId)
                If dc IsNot Nothing Then
                    proxy = New SyncClientProxy(dc.GetValue("ServerURL"))
                End If
            End If
            Return proxy
        End Function
        
        Public Overridable Property Connection() As GeneralConnection
            Get
                If mConnection Is Nothing Then
                    mConnection = New GeneralConnection
                End If
                Return mConnection
            End Get
            Set(ByVal value As GeneralConnection)
                mConnection = value
            End Set
        End Property

        Public Function RunTaskUsername(ByVal serverId As Integer, ByVal taskTitle As String, ByVal taskType As String, ByVal taskData As String) As String
            Dim theResult As String = ""
            Try
                Dim proxy As SyncClientProxy = GetProxy(serverId)
                ' Get the credentials and to obtain UsernameToken for the service call -

                ' The first way is to utilize the PasswordDigest as the hashing algorithm
                ' Works with XmlSerializerSecurityTokenManager.Default & UsernameTokenManager.Default -
                Dim userName As String = System.Configuration.ConfigurationSettings.AppSettings.Item("CMSStagingServiceUsername")
                Dim password As String = System.Configuration.ConfigurationSettings.AppSettings.Item("CMSStagingServicePassword")
                ' The configured password is replaced by the Base64 text of a SHA-1 hash of its
                ' UTF-16 bytes, and that text is the password the token carries in hashed form.
                Dim cryptoTransformSHA1 As New System.Security.Cryptography.SHA1CryptoServiceProvider
                Dim buffer() As Byte = System.Text.Encoding.Unicode.GetBytes(password)
                Dim hash() As Byte = cryptoTransformSHA1.ComputeHash(buffer)
                password = Convert.ToBase64String(hash)
                Dim token As New Microsoft.Web.Services2.Security.Tokens.UsernameToken(userName, password, Microsoft.Web.Services2.Security.Tokens.PasswordOption.SendHashed)

                ' Add Security to SoapContext's Security Element ...
                ' Works with XmlSerializerSecurityTokenManager.Default & UsernameTokenManager.Default -
                proxy.RequestSoapContext.Security.Tokens.Add(token)
                ' The message is signed with the same username token, so the server can check both
                ' the credentials and the message body.
                proxy.RequestSoapContext.Security.Elements.Add(New Microsoft.Web.Services2.Security.MessageSignature(token))

                ' Expire the Context
                proxy.RequestSoapContext.Security.Timestamp.TtlInSeconds = 60

                ' Run the synchronize task
                theResult = proxy.ProcessSyncTask(taskTitle, taskType, taskData)
            Catch ex As Exception
                ' A failure is returned as text rather than thrown, so RunSyncTask treats it as a
                ' failed task.
                theResult = ex.Message
            End Try
            Return theResult
        End Function

        Public Function RunTaskX509(ByVal serverId As Integer, ByVal taskTitle As String, ByVal taskType As String, ByVal taskData As String) As String
            Try
                Dim proxy As SyncClientProxy = GetProxy(serverId)
                ' With no client certificate available, the explicit exception below is caught,
                ' and its message becomes the failed result.
                Dim token As Microsoft.Web.Services2.Security.Tokens.X509SecurityToken = Functions.GetClientX509Token()
                If token Is Nothing Then
                    Throw New ApplicationException("Unable to obtain security token.")
                End If

                proxy.RequestSoapContext.Security.Tokens.Add(token)
                proxy.RequestSoapContext.Security.Elements.Add(New Microsoft.Web.Services2.Security.MessageSignature(token))
                Return proxy.ProcessSyncTask(taskTitle, taskType, taskData)

            Catch ex As Exception
                Return ex.Message
            End Try

        End Function

        Public Function RunSyncTask(ByVal taskId As Integer, ByVal serverId As Integer) As String
            Dim theResult As String
            Dim localTask As New DataClass("CMS.SyncTask", taskId)
            If localTask IsNot Nothing Then
                ' The X.509 path is used only when the setting exists and equals "true" in any
                ' letter case. A missing setting or any other value selects the username token
                ' path.
                If Not System.Configuration.ConfigurationSettings.AppSettings.Item("CMSStagingServiceUseX509Certificates") Is Nothing AndAlso _
                    System.Configuration.ConfigurationSettings.AppSettings.Item("CMSStagingServiceUseX509Certificates").ToLower = "true" Then
                    theResult = RunTaskX509(serverId, localTask.GetValue("TaskTitle"), localTask.GetValue("TaskType"), localTask.GetValue("TaskData"))
                Else
                    theResult = RunTaskUsername(serverId, localTask.GetValue("TaskTitle"), localTask.GetValue("TaskType"), localTask.GetValue("TaskData"))
                End If

                ' Log synchronization
                Dim sLog As New SyncLogManager()
                ' Writes the log entry before the status update, using the same result text, so
                ' each attempt is logged whatever status follows.
                sLog.AddSyncLog(taskId, serverId, theResult)

                ' Update the synchronization status
                Dim syncManager As New SyncTaskManager(TreeProvider)
                ' Appending "" turns a Nothing reply into "". A reply of "" or Nothing gives
                ' SUCCESSFUL, while any text such as "Unable to obtain security token." gives
                ' FAILED.
                If theResult & "" <> "" Then
                    ' Failed
                    syncManager.SetSyncStatus(taskId, serverId, "FAILED")
                Else
                    ' Successful
                    syncManager.SetSyncStatus(taskId, serverId, "SUCCESSFUL")
                End If
            End If
            Return theResult
        End Function

        Public Function RunSyncTask(ByVal taskId As Integer, ByVal approvedOnly As Boolean) As String
            Dim ds As DataSet
            Dim where As String

            ' For taskId 5 with approvedOnly False, this builds "TaskID=5 AND
            ' (SyncStatus='APPROVED' OR SyncStatus='FAILED')", so tasks that failed earlier are
            ' retried.
            where = "TaskID=" & taskId
            If approvedOnly Then
                where &= " AND SyncStatus='APPROVED'"
            Else
                where &= " AND (SyncStatus='APPROVED' OR SyncStatus='FAILED')"
            End If

            ds = Connection.ExecuteQuery("cms.synchronization.selectlist", Nothing, where, "TaskID ASC")
            If Not ds Is Nothing AndAlso ds.Tables.Count <> 0 Then
                Dim theResult As String
                For Each dr As DataRow In ds.Tables(0).Rows
                    ' Each row names one target server for this task, and every send is logged and
                    ' given a status.
                    theResult = RunSyncTask(taskId, CInt(dr("ServerID")))
                    If theResult & "" <> "" Then
                        ' Stops at the first failing server and returns its message, so the
                        ' remaining servers in the list are not tried in this call.
                        Return theResult
                    End If
                Next
            End If
            ' Nothing means every selected server succeeded or no row matched.
            Return Nothing
        End Function

        Public Sub RunSynchronization(ByVal serverID As Integer, ByVal approvedonly As Boolean)
            Dim ds As DataSet
            ' For server 3 with approvedonly True, this builds "ServerID=3 AND
            ' SyncStatus='APPROVED'", and TaskID ASC sends the tasks in ID order.
            Dim where As String = "ServerID=" & serverID

            ' Approved only
            If approvedonly Then
                where &= " AND SyncStatus='APPROVED'"
            Else
                where &= " AND (SyncStatus='APPROVED' OR SyncStatus='FAILED')"
            End If

            ds = Connection.ExecuteQuery("cms.synchronization.selectlist", Nothing, where, "TaskID ASC")
            If Not ds Is Nothing AndAlso ds.Tables.Count <> 0 Then
                Dim dr As DataRow
                ' Unlike the per-task overload, this loop goes on after a failure. The result is
                ' ignored here because RunSyncTask has already logged it and set the status.
                For Each dr In ds.Tables(0).Rows

                    ' Call the synchronization task
                    RunSyncTask(CInt(dr("TaskID")), serverID)
                Next
            End If
        End Sub

        Public Sub RunSynchronization(ByVal approvedOnly As Boolean)
            ' Get all servers
            Dim ds As DataSet = Connection.ExecuteQuery("cms.syncserver.selectallservers", Nothing)
            If Not ds Is Nothing AndAlso ds.Tables.Count <> 0 Then
                ' Each server is processed fully before the next one starts, with the same
                ' approval filter.
                For Each dr As DataRow In ds.Tables(0).Rows
                    ' Run synchronization
                    RunSynchronization(CInt(dr("ServerID")), approvedOnly)
                Next
            End If
        End Sub
        
    End Class
End Namespace
