' Wizard step where the user enters the SELECT statement for the source data. IsValid runs the
' statement against the database named by the SourceConnectionString setting. It stores the
' statement in Importer.SelectQuery only if the statement returns at least one row. Load restores
' the previously stored query, so returning to this step shows it again.
Option Explicit On 
Option Strict On

Imports System.Data.SqlClient

Public Class StepQuery
    Inherits AbstractStep


#Region " Properties"

    ''' <summary>
    ''' Descriptive label for this step.
    ''' </summary>
    Public Overrides ReadOnly Property StepLabel() As String
        Get
            Return ResMan.GetString("StepQuery.Step")
        End Get
    End Property


    ''' <summary>
    ''' Long description of this step.
    ''' </summary>
    Public Overrides ReadOnly Property StepDescription() As String
        Get
            Return ResMan.GetString("StepQuery.Description")
        End Get
    End Property

#End Region

#Region " Validation methods"

    ''' <summary>
    ''' Indicates if this page is valid.
    ''' </summary>
    Public Overrides Function IsValid() As Boolean

        'Select statement must be specified.
        If txtQuery.Text.Trim() = "" Then
            MsgBox(ResMan.GetString("StepQuery.ErrorEmptyQueryText"))
            Return False
        End If

        ' The connection is not opened here. SqlDataAdapter.Fill opens and closes a closed
        ' connection by itself.
        Dim conn As New SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("SourceConnectionString"))
        Dim da As New SqlDataAdapter(Me.txtQuery.Text, conn)
        Dim ds As New DataSet

        Try
            ' Runs the whole query and loads every row into memory just to check that the query
            ' works.
            da.Fill(ds)
        Catch ex As Exception
            ' Any failure, whether a syntax error, a bad connection string or an unreachable
            ' server, is reported with the exception message.
            MsgBox(ResMan.GetString("StepQuery.ErrorInvalidQuery") & " " & ex.Message)
            Return False
        End Try

        'No results were returned for this query.
        If (ds.Tables.Count = 0) OrElse (ds.Tables(0).Rows.Count = 0) Then
            ' Tables.Count is 0 when the statement produces no result set, for example an UPDATE.
            ' Rows.Count is 0 when a SELECT matches nothing.
            MsgBox(ResMan.GetString("StepQuery.ErrorNoResults"))
            Return False
        End If

        ' Stored untrimmed, exactly as typed, and only after the checks above pass.
        Importer.SelectQuery = Me.txtQuery.Text

        Return True

    End Function

#End Region

#Region " Form events"

    Private Sub StepQuery_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblQuery.Text = ResMan.GetString("StepQuery.lblQuery")
        txtQuery.Text = Importer.SelectQuery
    End Sub

#End Region

End Class
