Imports System

Imports Kentico.CMS.DataEngine

Namespace Kentico.CMS.SyncWebService
Public Class SyncLogManager

    ''' <summary>
    ''' Adds new synchronization log record 
    ''' </summary>
    ''' <param name="taskId">Synchronization task ID</param>
    ''' <param name="serverId">Synchronization server ID</param>
    ''' <param name="errorMessage">Synchronization error message (if this parameter is blank, the value is NULL)</param>
    Public Sub AddSyncLog(ByVal taskId As Integer, ByVal serverId As Integer, ByVal errorMessage As String)

        ' Each call inserts a new row. An existing entry changes only through UpdateSyncLog.
        Dim synlog As New DataClass("CMS.SyncLog")

        synlog.SetValue("SyncTaskID", taskId)
        synlog.SetValue("SyncServerID", serverId)
        synlog.SetValue("SyncTimeStamp", Now)

        ' Appending "" turns a Nothing message into "", so both Nothing and a blank message store
        ' a database NULL.
        If errorMessage & "" <> "" Then
            synlog.SetValue("syncErrorMessage", errorMessage)
        Else
            synlog.SetValue("SyncErrorMessage", DBNull.Value)
        End If

        ' Save record
        synlog.Insert()

    End Sub


    ''' <summary>
    ''' Updates synchronization log record
    ''' </summary>
    ''' <param name="syncLogId">Syncronization log ID</param>
    ''' <param name="errorMessage">Synchronization error message (if this parameter is blank, the value is NULL)</param>
    Public Sub UpdateSyncLog(ByVal syncLogId As Integer, ByVal errorMessage As String)

        ' Loads the existing record by its ID, so only its error message is replaced.
        Dim synlog As New DataClass("CMS.SyncLog", syncLogId)


        If errorMessage & "" <> "" Then
            synlog.SetValue("SyncErrorMessage", errorMessage)
        Else
            synlog.SetValue("SyncErrorMessage", DBNull.Value)
        End If

        ' Save record 
        synlog.Update()

    End Sub

End Class
End Namespace
