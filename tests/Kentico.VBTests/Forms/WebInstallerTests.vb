Imports System.Reflection
Imports System.Windows.Forms
Imports Kentico.WebInstaller

Public Class WebInstallerTests

    ''' <summary>
    ''' The licence-key step refuses keys; the test itself then shows the step behind it and the
    ''' one of the database check (SQL Server), and goes on to deploy a web site and launch it.
    ''' </summary>
    <Fact>
    Public Sub MovesThroughItsStepsAndLogsTheDeployment()
        Dim source As String = Path.Combine(Path.GetTempPath(), "webinstaller-" & Guid.NewGuid().ToString("N"))
        Dim target As String = source & "-site"
        Directory.CreateDirectory(Path.Combine(source, "VB", "Pages"))
        File.WriteAllText(Path.Combine(source, "VB", "web.config"), "<add key=""CMSConnectionString"" value=""##CONNECTIONSTRING##"" /><add key=""CMSLicenseKey"" value=""##LICENSEKEY##"" />")
        File.WriteAllText(Path.Combine(source, "VB", "Site.vbproj"), "<VisualStudioProject><Build><config Name=""Debug"" OutputPath=""bin\"" /></Build></VisualStudioProject>")
        File.WriteAllText(Path.Combine(source, "VB", "Site.vbproj.webinfo"), "<VisualStudioUNCWeb><Web URLPath=""http://localhost/Site/Site.vbproj"" /></VisualStudioUNCWeb>")
        File.WriteAllText(Path.Combine(source, "VB", "Pages", "Default.aspx"), "page")

        Using form As New WizardForm()
            form.Show()
            Dim nextButton As Button = Find(Of Button)(form, "btnNext")
            Dim stepPanel As Panel = Find(Of Panel)(form, "pnlStep")

            nextButton.PerformClick()
            Find(Of TextBox)(form, "txtLicenseKey").Text = "ABCDEF-GHIJ"
            Assert.Equal({"The license key is not valid."}, AnsweringMessageBoxes(AddressOf nextButton.PerformClick))
            Assert.IsType(Of StepLicenseKey)(stepPanel.Controls(0))

            GetType(WizardForm).GetMethod("ShowStep", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {3})
            Dim installer As Installer = CType(stepPanel.Controls(0), AbstractStep).Installer
            installer.SourcePath = source
            nextButton.PerformClick()
            Find(Of TextBox)(form, "txtDiskPath").Text = target
            nextButton.PerformClick()

            Assert.IsType(Of StepDeployment)(stepPanel.Controls(0))
            Assert.StartsWith("Deployment finished.", Find(Of TextBox)(form, "txtStatus").Text)
            Assert.Equal(100, Find(Of ProgressBar)(form, "progBar").Value)
            Assert.Equal("page", File.ReadAllText(Path.Combine(target, "Pages", "Default.aspx")))
            Assert.Equal("<add key=""CMSConnectionString"" value=""Persist Security Info=False;Integrated Security=SSPI;database=;server=(local);"" /><add key=""CMSLicenseKey"" value=""ABCDEF-GHIJ"" />", File.ReadAllText(Path.Combine(target, "web.config")))
            Dim siteName As String = Path.GetFileName(target)
            Assert.Contains("URLPath=""http://localhost/" & siteName & "/Site.vbproj""", File.ReadAllText(Path.Combine(target, "Site.vbproj.webinfo")))
            Assert.Contains("OutputPath=""" & target & "\bin\""", File.ReadAllText(Path.Combine(target, "Site.vbproj")))

            nextButton.PerformClick()
            Assert.IsType(Of StepLaunch)(stepPanel.Controls(0))
            Assert.Equal("http://localhost/" & siteName & "/default.aspx", installer.CMSDeskURL)
            nextButton.PerformClick()
            Assert.False(form.Visible)
        End Using
        Directory.Delete(source, True)
        Directory.Delete(target, True)
    End Sub

End Class
