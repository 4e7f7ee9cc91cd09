''' <summary>
''' Wizard step that asks which code language the user prefers, with its label, description and
''' caption text taken from ResMan. When IsValid runs, the radio choice is written to
''' Installer.PreferredLanguage.
''' </summary>
Public Class StepChooseLanguage
    Inherits AbstractStep

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Public Overrides ReadOnly Property StepLabel() As String
        Get
            Return ResMan.GetString("StepChooseLanguage.Label")
        End Get
    End Property

    Public Overrides ReadOnly Property StepDescription() As String
        Get
            Return ResMan.GetString("StepChooseLanguage.Description")
        End Get
    End Property

    ''' <summary>
    ''' Never blocks the wizard: when radVB is not checked, "CS" is recorded.
    ''' </summary>
    Public Overrides Function IsValid() As Boolean
        If radVB.Checked Then
            Installer.PreferredLanguage = "VB"
        Else
            Installer.PreferredLanguage = "CS"
        End If
        Return True
    End Function

    Private Sub StepChooseLanguage_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblChooseLanguage.Text = ResMan.GetString("StepChooseLanguage.lblChooseLanguage")
    End Sub
End Class
