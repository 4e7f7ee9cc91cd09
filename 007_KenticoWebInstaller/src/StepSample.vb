Option Explicit On 

Public Class StepSample
  Inherits Kentico.WebInstaller.AbstractStep

#Region " Properties "

  Public Overrides ReadOnly Property StepLabel() As String
    Get
      Return ResMan.GetString("StepSample.Label")
    End Get
  End Property

  Public Overrides ReadOnly Property StepDescription() As String
    Get
      Return ResMan.GetString("StepSample.Description")
    End Get
  End Property

#End Region

#Region " Public methods "

  Public Overrides Function IsValid() As Boolean

    ' When the sample is not requested the step always passes; the path checks apply only while
    ' the box is checked.
    If Me.chkInstallSample.Checked Then

      ' A path of only spaces counts as empty.
      If Trim(Me.txtDiskPath.Text) = "" Then
        ' Empty path
        MsgBox(ResMan.GetString("StepSample.ErrorEmptyDiskPath"))
        Return False
      Else
        ' An existing folder needs a Yes before it is overwritten; a folder that does not exist
        ' passes without a prompt.
        If IO.Directory.Exists(Me.txtDiskPath.Text) Then
          If MsgBox(ResMan.GetString("StepSample.QuestionOverwrite"), MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then
            Return False
          End If
        End If
      End If
    End If

    Return True
  End Function

#End Region

#Region " Event hadlers "

  ' Open Dialog button for folder selection
  Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBrowse.Click

    Dim dlg As New FolderDialog
    Dim res As DialogResult
    res = dlg.DisplayDialog(ResMan.GetString("StepSample.ChooseFolder"))
    If res = DialogResult.OK Then
      ' Need to browse the web site folder
      Me.txtDiskPath.Text = dlg.Path

    End If

  End Sub

  Private Sub StepSample_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint

    ' This runs on every repaint, so while site creation is off the box is unchecked again each
    ' time, which also disables the group.
    If Not (Me.Installer.CreateWebSite) Then
      'Web site creation disabled
      Me.chkInstallSample.Checked = False
      Me.chkInstallSample.Enabled = False
    Else
      'Web site creation enabled
      Me.chkInstallSample.Enabled = True
    End If

    ' Clearing the path box brings this default back on the next repaint.
    If (Me.txtDiskPath.Text = "") Then
      Me.txtDiskPath.Text = "c:\inetpub\wwwroot\MobileStore"
    End If

  End Sub

  Private Sub chkInstallSample_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkInstallSample.CheckedChanged
    If Me.chkInstallSample.Checked Then
      Me.boxWebSite.Enabled = True
    Else
      Me.boxWebSite.Enabled = False
    End If

  End Sub

  ' Shown by the wizard: the language chosen on the language step is checked, and can be changed here.
  Private Sub StepSample_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.ParentChanged
    If Not (Me.Parent Is Nothing) Then
      If Me.Installer.PreferredLanguage = "CS" Then Me.radLanguageCS.Checked = True Else Me.radLanguageVB.Checked = True
    End If
  End Sub

  Private Sub StepSample_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    Me.lblDiskPath.Text = ResMan.GetString("StepSample.lblDiskPath")
    Me.lblLanguage.Text = ResMan.GetString("StepSample.lblLanguage")
    Me.chkInstallSample.Text = ResMan.GetString("StepSample.chkInstallSample")
    Me.boxWebSite.Text = ResMan.GetString("StepSample.boxWebSite")
    Me.btnBrowse.Text = ResMan.GetString("StepSample.btnBrowse")
  End Sub

#End Region

End Class
