Imports System.Collections
Imports System.Linq
Imports System.Reflection
Imports System.Web
Imports System.Web.Hosting
Imports Kentico.CMS.SyncWebService
Imports Kentico.CMS.TreeEngine
Imports Kentico.TestHost

Namespace Staging

    ''' <summary>
    ''' The Visual Basic staging client of 033, run in an ASP.NET domain of its own (settings from its
    ''' web.config, a database of its own), sends a task to the receiver served over HTTP.
    ''' </summary>
    Public Class SyncClientRun
        Inherits MarshalByRefObject

        Public Shared Function Start() As SyncClientRun
            Dim site As String = Path.Combine(Path.GetTempPath(), "kentico-vbclient-" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(Path.Combine(site, "bin"))
            For Each file As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll").Concat(Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "SqlServerStandIn.exe"))
                System.IO.File.Copy(file, Path.Combine(site, "bin", Path.GetFileName(file)))
            Next
            Dim cms As String = Path.Combine(WebApplication.RepositoryRoot, "002_KenticoCMSCMSDesk", "src")
            For Each folder As String In New String() {"metadata", "cms_resources"}
                System.Diagnostics.Process.Start("ln", "-s """ & Path.Combine(cms, folder) & """ """ & Path.Combine(site, folder) & """").WaitForExit()
            Next
            SqlServerStandIn.DataConnection.CreateDatabase(Path.Combine(site, "client.db"), Path.Combine(cms, "cmsdesk", "SQL"))
            System.IO.File.WriteAllText(Path.Combine(site, "web.config"),
                "<configuration><appSettings>" &
                "<add key=""CMSLicenseKey"" value=""" & WebApplication.NoKey & """ />" &
                "<add key=""CMSDataConnectionAssembly"" value=""SqlServerStandIn"" />" &
                "<add key=""CMSConnectionString"" value=""Data Source=client.db"" />" &
                "<add key=""CMSMetadataFolder"" value=""~/metadata"" />" &
                "<add key=""CMSDefaultCultureCode"" value=""en-us"" />" &
                "<add key=""CMSStagingLogChanges"" value=""true"" />" &
                "<add key=""CMSStagingServiceUsername"" value=""staging"" />" &
                "<add key=""CMSStagingServicePassword"" value=""staging"" />" &
                "</appSettings></configuration>")
            Return CType(ApplicationHost.CreateApplicationHost(GetType(SyncClientRun), "/", site), SyncClientRun)
        End Function

        Public Overrides Function InitializeLifetimeService() As Object
            Return Nothing
        End Function

        ''' <summary>
        ''' Adds the receiver as a server, logs the update of a news document and runs
        ''' the task to the server; returns the result and the task's status.
        ''' </summary>
        Public Function RunTask(ByVal receiverUrl As String, ByVal newsTitle As String) As String
            HttpContext.Current = New HttpContext(New SimpleWorkerRequest("default.aspx", "", New StringWriter()))
            ' The test's own act: the licence check counts as passed for the request's address.
            Dim results As Hashtable = CType(Type.GetType("Kentico.LicenseProvider.LicenseManager, Kentico.LicenseProvider").GetField("mCheckedURLsResults", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), Hashtable)
            results(HttpContext.Current.Request.Url.GetLeftPart(UriPartial.Authority).ToLower()) = [Enum].Parse(Type.GetType("Kentico.LicenseProvider.LicenseValidityResultEnum, Kentico.LicenseProvider"), "OK")

            Dim server As New Kentico.CMS.DataEngine.DataClass("CMS.SyncServer")
            server.SetValue("ServerName", "Receiver")
            server.SetValue("ServerURL", receiverUrl)
            server.Insert()

            Dim tree As New TreeProvider()
            Dim node As TreeNode = tree.SelectSingleNode("/news/Our online store is open", TreePathTypeEnum.AliasPath)
            node.SetValue("NewsTitle", newsTitle)
            CommonMethods.LogSynchronization(tree, node, "UPDATEDOC")
            Dim taskId As Integer = CInt(tree.Connection.ExecuteQuery("cms.synctask.selectalltasks", Nothing).Tables(0).Rows(0)("TaskID"))

            Dim result As String = New SyncClient().RunSyncTask(taskId, CInt(server.GetValue("ServerID")))
            Return result & "|" & CStr(tree.Connection.ExecuteQuery("cms.synchronization.selectlist", Nothing, "TaskID=" & taskId, "").Tables(0).Rows(0)("SyncStatus"))
        End Function

    End Class

    Public Class SyncClientTests

        <Fact>
        Public Sub TaskOfTheVisualBasicClientReachesTheReceiver()
            Dim receiver As WebApplication = WebApplication.Start("033_KenticoCMSSyncWebService", True)

            Assert.Equal("|SUCCESSFUL", SyncClientRun.Start().RunTask(receiver.Listen() & "SyncReceiver.asmx", "Open every day"))

            Assert.Equal(New String() {"Open every day"}, receiver.Query("SELECT NewsTitle FROM CMS_News WHERE NewsID = 2"))
        End Sub

    End Class

End Namespace
