Imports System.IO

''' <summary>
''' Runs the seven steps in order. Next leaves a step only when its IsValid accepts it; showing
''' the deployment step runs the deployment.
''' </summary>
Public Class WizardForm

    Private mInstaller As New Installer
    Private mSteps() As AbstractStep = {New StepIntro, New StepLicenseKey, New StepDatabase, New StepChooseLanguage, New StepSample, New StepDeployment, New StepLaunch}
    Private mCurrent As Integer

    Public Sub New()
        MyBase.New()
        InitializeComponent()

        For Each s As AbstractStep In mSteps
            s.Installer = mInstaller
        Next
    End Sub

    Private Sub WizardForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = ResMan.GetString("Wizard.Title")
        btnBack.Text = ResMan.GetString("Wizard.Back")
        btnCancel.Text = ResMan.GetString("Wizard.Cancel")
        ShowStep(0)
    End Sub

    ''' <summary>
    ''' Shows the step of the given index. The deployment cannot be gone back to or repeated.
    ''' </summary>
    Private Sub ShowStep(ByVal index As Integer)
        Dim s As AbstractStep = mSteps(index)
        mCurrent = index
        pnlStep.Controls.Clear()
        pnlStep.Controls.Add(s)
        lblStepLabel.Text = s.StepLabel
        lblStepDescription.Text = s.StepDescription
        btnBack.Enabled = index > 0 AndAlso index < 5
        If index = mSteps.Length - 1 Then
            btnNext.Text = ResMan.GetString("Wizard.Finish")
        Else
            btnNext.Text = ResMan.GetString("Wizard.Next")
        End If
        If TypeOf s Is StepDeployment Then
            Deploy(CType(s, StepDeployment))
        End If
    End Sub

    Private Sub btnNext_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnNext.Click
        If Not mSteps(mCurrent).IsValid() Then
            Return
        End If
        If mCurrent = mSteps.Length - 1 Then
            Close()
        Else
            ShowStep(mCurrent + 1)
        End If
    End Sub

    Private Sub btnBack_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBack.Click
        ShowStep(mCurrent - 1)
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Close()
    End Sub

    ''' <summary>
    ''' Copies the sample web site in the language chosen on the sample step to its disk path,
    ''' writes the connection string and the license key into its .config files, and points its
    ''' project file and .webinfo file at the new folder and address.
    ''' </summary>
    Private Sub Deploy(ByVal log As StepDeployment)
        Dim sample As StepSample = CType(mSteps(4), StepSample)

        btnNext.Enabled = False
        btnCancel.Enabled = False
        Try
            If sample.chkInstallSample.Checked Then
                Dim language As String = IIf(sample.radLanguageVB.Checked, "VB", "CS")
                Dim source As String = Path.Combine(mInstaller.SourcePath, language)
                Dim target As String = sample.txtDiskPath.Text.Trim().TrimEnd("\"c, "/"c)
                Dim url As String = "http://localhost/" & Path.GetFileName(target.Replace("\"c, "/"c))
                Dim files() As String = Directory.GetFiles(source, "*", SearchOption.AllDirectories)
                Dim done As Integer = 0
                Dim folder As String = Nothing

                For Each file As String In files
                    ' The helpers take Windows paths: the parts are joined with backslashes.
                    Dim dest As String = (target & "\" & file.Substring(source.Length + 1)).Replace("/"c, "\"c)
                    ' One entry per folder: the log's whole text is rebuilt on each entry.
                    If Path.GetDirectoryName(file) <> folder Then
                        folder = Path.GetDirectoryName(file)
                        log.WriteToLog(String.Format(ResMan.GetString("StepDeployment.Copying"), dest.Substring(0, dest.LastIndexOf("\"c))))
                    End If
                    Functions.EnsureDiskPath(dest)
                    IO.File.Copy(file, dest, True)

                    Select Case Path.GetExtension(dest).ToLower()
                        Case ".config"
                            Functions.ReplaceInFile(dest, "##CONNECTIONSTRING##", Functions.GetConnectionString(mInstaller.AuthenticationMode, mInstaller.ServerName, mInstaller.DatabaseName, mInstaller.UserName, mInstaller.Password))
                            Functions.ReplaceInFile(dest, "##LICENSEKEY##", mInstaller.LicenseKey)
                        Case ".webinfo"
                            Functions.UpdateWebInfo(dest, url & "/" & Path.GetFileNameWithoutExtension(dest))
                        Case ".vbproj", ".csproj"
                            Functions.UpdateOutputPath(dest, target & "\bin\")
                    End Select

                    log.AddProgressBar((done + 1) * 100 \ files.Length - done * 100 \ files.Length)
                    done += 1
                Next

                mInstaller.TutorialURL = url & "/cmsdesk/default.aspx"
                mInstaller.CMSDeskURL = url & "/default.aspx"
            Else
                log.WriteToLog(ResMan.GetString("StepDeployment.NoSample"))
            End If
            log.WriteToLog(ResMan.GetString("StepDeployment.Done"))
        Catch ex As Exception
            log.WriteToLog(String.Format(ResMan.GetString("StepDeployment.Error"), ex.Message))
        End Try
        log.AddProgressBar(100)
        btnNext.Enabled = True
        btnCancel.Enabled = True
    End Sub

End Class
