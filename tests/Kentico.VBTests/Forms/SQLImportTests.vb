Imports System.Configuration
Imports System.Reflection
Imports System.Windows.Forms
Imports Kentico.CMS.TreeEngine
Imports SQLImport

''' <summary>
''' The wizard and the import on a new copy of the sample database; the metadata folder
''' ("metadata" of the working directory) is the CMS application's.
''' </summary>
Public Class SQLImportTests
    Implements IDisposable

    Private ReadOnly mDirectory As String = Directory.GetCurrentDirectory()
    Private ReadOnly mDatabase As String = Path.Combine(Path.GetTempPath(), "sqlimport-test-" & Guid.NewGuid().ToString("N") & ".db")

    Public Sub New()
        Dim root As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(root, "Kentico.slnx"))
            root = Path.GetDirectoryName(root.TrimEnd("/"c))
        Loop
        SqlServerStandIn.DataConnection.CreateDatabase(mDatabase, Path.Combine(root, "002_KenticoCMSCMSDesk", "src", "cmsdesk", "SQL"))
        Directory.SetCurrentDirectory(Path.Combine(root, "002_KenticoCMSCMSDesk", "src"))

        ' The test's own acts: the settings of this run (the product code, no key) and the
        ' licence check counted as passed.
        SetAppSetting("CMSConnectionString", "Data Source=" & mDatabase)
        SetAppSetting("CMSLicenseKey", "CS")
        GetType(Kentico.LicenseProvider.LicenseManager).GetField("mLicenseWasCheckedOK", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, True)
    End Sub

    ''' <summary>
    ''' Sets a setting in the configuration that this process has read (Mono's).
    ''' </summary>
    Private Shared Sub SetAppSetting(ByVal key As String, ByVal value As String)
        Dim system As Object = GetType(ConfigurationManager).GetField("configSystem", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        Dim settings As KeyValueConfigurationCollection = CType(system.GetType().GetProperty("Configuration", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(system), System.Configuration.Configuration).AppSettings.Settings
        settings.Remove(key)
        settings.Add(key, value)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.SetCurrentDirectory(mDirectory)
        File.Delete(mDatabase)
    End Sub

    ''' <summary>
    ''' An empty query, a path of no document and a mapping without NodeName are refused. The
    ''' query's check needs SQL Server: the test itself goes on to the target step.
    ''' </summary>
    <Fact>
    Public Sub StepsRefuseInvalidInput()
        Using form As New WizardForm()
            form.Show()
            Dim nextButton As Button = Find(Of Button)(form, "btnNext")
            Dim stepPanel As Panel = Find(Of Panel)(form, "pnlStep")

            Assert.Equal({"Please enter the select statement."}, AnsweringMessageBoxes(AddressOf nextButton.PerformClick))
            GetType(WizardForm).GetMethod("ShowStep", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {1})

            Find(Of TextBox)(form, "txtTargetIDPath").Text = "/4/999"
            Assert.Equal({"No document has this ID path."}, AnsweringMessageBoxes(AddressOf nextButton.PerformClick))
            Find(Of TextBox)(form, "txtTargetIDPath").Text = "/4"
            nextButton.PerformClick()

            Find(Of TextBox)(form, "txtMapping").Text = "Title;NewsTitle"
            Assert.Equal({"No column is mapped to the NodeName field."}, AnsweringMessageBoxes(AddressOf nextButton.PerformClick))
            Find(Of TextBox)(form, "txtMapping").Text = "Title;NodeName" & vbCrLf & "Title;NewsTitle"
            nextButton.PerformClick()

            Assert.IsType(Of StepSummary)(stepPanel.Controls(0))
            Assert.Contains("Target ID path: /4", Find(Of TextBox)(form, "txtSummary").Text)
        End Using
    End Sub

    ''' <summary>
    ''' Given rows become news documents under /4; a row without a name is listed as failed.
    ''' </summary>
    <Fact>
    Public Sub ImportCreatesOneDocumentPerRow()
        Dim importer As New Importer()
        importer.TargetDocumentTemplate = "cms.news"
        importer.TargetIDPath = "/4"
        importer.XML.SelectSingleNode("/import/mappings").InnerXml = "<map source=""Title"" target=""NodeName"" /><map source=""Title"" target=""NewsTitle"" /><map source=""Summary"" target=""NewsSummary"" />"
        Dim rows As New DataTable()
        rows.Columns.Add("Title")
        rows.Columns.Add("Summary")
        rows.Rows.Add("Imported phone", "The first row")
        rows.Rows.Add("", "A row without a name")
        rows.Rows.Add("Imported price list", "The third row")

        Using form As New Form(), process As New StepProcess()
            form.Controls.Add(process)
            form.Show()
            importer.ImportRows(rows, process)

            Assert.Equal(3, process.ProgressBar.Value)
            Dim failed As DataTable = CType(process.GridFailedRecords.DataSource, DataTable)
            Assert.Equal("A row without a name", Assert.Single(failed.Rows)("Summary"))
            Assert.True(process.GridFailedRecords.Visible)
        End Using
        Dim news As DataTable = New TreeProvider().SelectNodes("/news/%", TreePathTypeEnum.AliasPath, "cms.news").Tables(0)
        Dim phone As DataRow = Assert.Single(news.Select("NodeName = 'Imported phone'"))
        Assert.Equal("Imported phone", phone("NewsTitle"))
        Assert.Equal("The first row", phone("NewsSummary"))
        Assert.Single(news.Select("NodeName = 'Imported price list' AND ParentNodeID = 4"))
    End Sub

End Class
