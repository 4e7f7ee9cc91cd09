Imports System.Windows.Forms

Public Class StepDeployment
    Inherits AbstractStep

    ''' <summary>
    ''' Returns step label.
    ''' </summary>
    Public Overrides ReadOnly Property StepLabel() As String
        Get
            Return ResMan.GetString("StepDeployment.Label")
        End Get
    End Property


    ''' <summary>
    ''' Returns step description.
    ''' </summary>
    Public Overrides ReadOnly Property StepDescription() As String
        Get
            Return ResMan.GetString("StepDeployment.Description")
        End Get
    End Property


    ''' <summary>
    ''' Writes text to the log.
    ''' </summary>
    Public Sub WriteToLog(ByVal str As String)
        ' The newest entry goes on top, and the whole text is rebuilt on each call.
        txtStatus.Text = str & ControlChars.CrLf & txtStatus.Text
        ' Pumps pending messages so the log repaints while the caller keeps the UI thread busy.
        Application.DoEvents()
    End Sub


    ''' <summary>
    ''' Adds value to progress bar.
    ''' </summary>
    Public Sub AddProgressBar(ByVal value As Integer)
        ' Caps at 100 because a Value above the default Maximum throws, so 90 plus 25 gives 100.
        If (((progBar.Value + value) > 100)) Then
            progBar.Value = 100
        Else
            progBar.Value += value
        End If
        Application.DoEvents()
    End Sub


    ''' <summary>
    ''' Sets labels.
    ''' </summary>
    Private Sub StepDeployment_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.lblDeploymentLog.Text = ResMan.GetString("StepDeployment.lblDeploymentLog")
    End Sub
End Class
