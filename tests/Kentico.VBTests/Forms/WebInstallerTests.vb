Imports System.Reflection
Imports System.Windows.Forms
Imports Kentico.TestHost
Imports Kentico.WebInstaller

Public Class WebInstallerTests

    ''' <summary>
    ''' The licence-key step refuses keys (no key is made); the test itself then shows the step
    ''' behind it and the one of the database check (SQL Server), and goes on to deploy the
    ''' sample site of the language chosen on the language step (the sample step follows it) that
    ''' the build puts beside the installer, every file under its name, and launch it.
    ''' </summary>
    <Theory>
    <InlineData("CS", "010_WebProjectCS", "WebProjectCS.csproj")>
    <InlineData("VB", "013_WebProjectVB", "WebProjectVB.vbproj")>
    Public Sub MovesThroughItsStepsAndDeploysTheSampleSite(ByVal language As String, ByVal folder As String, ByVal project As String)
        Dim site As String = Path.Combine(WebApplication.RepositoryRoot, folder, "src")
        Dim target As String = Path.Combine(Path.GetTempPath(), "webinstaller-" & Guid.NewGuid().ToString("N"))

        Using form As New WizardForm()
            form.Show()
            Dim nextButton As Button = Find(Of Button)(form, "btnNext")
            Dim stepPanel As Panel = Find(Of Panel)(form, "pnlStep")

            ' Leaves the intro step.
            nextButton.PerformClick()
            Find(Of TextBox)(form, "txtLicenseKey").Text = WebApplication.NoKey
            ' The key step refuses NoKey, AnsweringMessageBoxes closes its message box and
            ' collects the text, and the wizard stays on StepLicenseKey.
            Assert.Equal({"The license key is not valid."}, AnsweringMessageBoxes(AddressOf nextButton.PerformClick))
            Assert.IsType(Of StepLicenseKey)(stepPanel.Controls(0))

            ' ShowStep is private, so it is invoked through reflection to jump to index 3,
            ' StepChooseLanguage in mSteps, past the license key and database steps.
            GetType(WizardForm).GetMethod("ShowStep", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {3})
            ' The WizardForm constructor gives every step the same Installer, so a change made
            ' through this step is what Deploy reads.
            Dim installer As Installer = CType(stepPanel.Controls(0), AbstractStep).Installer
            ' The default SourcePath is derived from the folder of the loaded Installer assembly,
            ' so it is pointed at the installer's own build output here.
            installer.SourcePath = Path.Combine(WebApplication.RepositoryRoot, "007_KenticoWebInstaller", "src", "bin", "Debug", "Files")
            ' The C# choice is the radio button named RadioButton2 and the VB one radVB.
            Find(Of RadioButton)(form, If(language = "CS", "RadioButton2", "radVB")).Checked = True
            nextButton.PerformClick()
            Find(Of TextBox)(form, "txtDiskPath").Text = target
            ' Next on the sample step shows StepDeployment, and ShowStep runs Deploy at once, so
            ' the deployment has finished by the time this call returns.
            nextButton.PerformClick()

            Assert.IsType(Of StepDeployment)(stepPanel.Controls(0))
            Dim deploymentLog As String = Find(Of TextBox)(form, "txtStatus").Text
            ' The final message comes first, so the log lists its entries newest first.
            Assert.StartsWith("Deployment finished.", deploymentLog)
            ' Each folder entry shows its path with backslashes, because Deploy turns every / into
            ' \; the expected text converts a Unix temp path the same way.
            Assert.Contains("Copying files to " & target.Replace("/"c, "\"c) & "\cmsdesk\content" & vbCrLf, deploymentLog)
            ' Deploy's per-file steps, (done+1)*100\n minus done*100\n, add up to exactly 100; for
            ' example, 3 files give 33, 33 and 34.
            Assert.Equal(100, Find(Of ProgressBar)(form, "progBar").Value)
            Assert.Equal(File.ReadAllText(Path.Combine(site, "default.aspx")), File.ReadAllText(Path.Combine(target, "default.aspx")))
            Assert.Equal(File.ReadAllText(Path.Combine(site, "cmsdesk", "logon.aspx")), File.ReadAllText(Path.Combine(target, "cmsdesk", "logon.aspx")))
            ' The folders spelt in two ways (content and Content, tools and Tools ...) too.
            Dim source As String = Path.Combine(installer.SourcePath, language)
            Dim deployed As New List(Of String)(Directory.GetFiles(target, "*", SearchOption.AllDirectories))
            For Each name As String In Directory.GetFiles(source, "*", SearchOption.AllDirectories)
                ' Every source file must exist under the same relative name with its letter case,
                ' so folders whose names differ only in case stay apart.
                Assert.Contains(target & name.Substring(source.Length), deployed)
            Next
            Assert.Contains(Path.Combine(target, "cmsdesk", "Content", "edit.aspx"), deployed)
            ' The project file keeps its AssemblyName after UpdateOutputPath rewrites it.
            Assert.Contains("<AssemblyName>" & Path.GetFileNameWithoutExtension(project) & "</AssemblyName>", File.ReadAllText(Path.Combine(target, project)))
            ' Pointing the output path at target\bin does not create that folder.
            Assert.False(Directory.Exists(Path.Combine(target, "bin")))
            Dim config As New Xml.XmlDocument()
            config.Load(Path.Combine(target, "web.config"))
            ' Built by GetConnectionString for Windows authentication, server (local) and an empty
            ' database name, because no step reached here sets them.
            Assert.Equal("Persist Security Info=False;Integrated Security=SSPI;database=;server=(local);", config.SelectSingleNode("/configuration/appSettings/add[@key='CMSConnectionString']/@value").Value)
            Assert.Equal(WebApplication.NoKey, config.SelectSingleNode("/configuration/appSettings/add[@key='CMSLicenseKey']/@value").Value)
            Dim siteName As String = Path.GetFileName(target)
            ' The .webinfo URL is the site address plus the file name without .webinfo, which here
            ' is the project file name.
            Assert.Contains("URLPath=""http://localhost/" & siteName & "/" & project & """", File.ReadAllText(Path.Combine(target, project & ".webinfo")))

            nextButton.PerformClick()
            Assert.IsType(Of StepLaunch)(stepPanel.Controls(0))
            ' Deploy sets CMSDeskURL to the site address plus /default.aspx.
            Assert.Equal("http://localhost/" & siteName & "/default.aspx", installer.CMSDeskURL)
            nextButton.PerformClick()
            ' Finish on the last step closes the form, which leaves it no longer visible.
            Assert.False(form.Visible)
        End Using
        Directory.Delete(target, True)
    End Sub

End Class
