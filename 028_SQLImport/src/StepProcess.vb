Option Explicit On 
Option Strict On

''' <summary>
''' Import progress page. It holds no logic, and import code drives it through the control
''' references below.
''' </summary>
Public Class StepProcess
    Inherits AbstractStep


#Region " Properties"

    ''' <summary>
    ''' Descriptive label for this step.
    ''' </summary>
    Public Overrides ReadOnly Property StepLabel() As String
        Get
            Return ResMan.GetString("StepProcess.Step")
        End Get
    End Property


    ''' <summary>
    ''' Long description of this step.
    ''' </summary>
    Public Overrides ReadOnly Property StepDescription() As String
        Get
            Return ResMan.GetString("StepProcess.Description")
        End Get
    End Property

#End Region

#Region " Validation methods"

    ''' <summary>
    ''' Indicates if this page is valid.
    ''' </summary>
    Public Overrides Function IsValid() As Boolean
        ' There is no input here, so this page never blocks navigation.
        Return True
    End Function

    ''' <summary>
    ''' Reference to progress bar.
    ''' </summary>
    Public ReadOnly Property ProgressBar() As ProgressBar
        Get
            Return Me.progBar
        End Get
    End Property


    ''' <summary>
    ''' Reference to grid of failed records.
    ''' </summary>
    Public ReadOnly Property GridFailedRecords() As DataGrid
        Get
            Return Me.gridFailed
        End Get
    End Property


    ''' <summary>
    ''' Reference to failed records label.
    ''' </summary>
    Public ReadOnly Property LabelFailedRecords() As Label
        Get
            Return Me.lblFailedRecords
        End Get
    End Property

#End Region

#Region " Form events"

    Private Sub StepProcess_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.lblImportingData.Text = ResMan.GetString("StepProgress.ImportingData")
        ' The failed-rows grid and its label start hidden on every load. Nothing in this class
        ' makes them visible again.
        Me.gridFailed.Visible = False
        Me.lblFailedRecords.Text = ResMan.GetString("StepProcess.FailedRecords")
        Me.lblFailedRecords.Visible = False

    End Sub

#End Region

End Class
