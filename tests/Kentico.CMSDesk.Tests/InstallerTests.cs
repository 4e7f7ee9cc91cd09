/*
 * Drives the installer of an application started without a connection string. xUnit builds a new
 * test class object for each test, so the field below starts a fresh application every time. The
 * logon page redirects to install.aspx, whose settings check passes. The database step is then
 * posted back twice, each post built from the previous answer, to reach the two errors that appear
 * before any connection is made.
 */
using Kentico.TestHost;
using Xunit;

namespace Kentico.CMSDesk.Tests
{
    /// <summary>
    /// The installer of an application whose connection string is not set yet. Its database step
    /// needs a real SQL Server: it is followed up to the connection.
    /// </summary>
    public class InstallerTests
    {
        readonly WebApplication app = WebApplication.Start("002_KenticoCMSCMSDesk", true, false);

        [Fact]
        public void WithoutConnectionStringTheDeskOpensTheInstallerWhoseSettingsCheckPasses()
        {
            Assert.Contains("Location: /cmsdesk/install.aspx", app.Request("cmsdesk/logon.aspx", null));

            string page = app.Request("cmsdesk/install.aspx", null);

            Assert.StartsWith("200", page);
            Assert.Contains("Database setup", page);
            Assert.Contains("<span id=\"lblSystemError\"></span>", page);
        }

        [Fact]
        public void DatabaseStepRefusesAnEmptyServerAndReportsAServerItCannotReach()
        {
            string page = app.Request("cmsdesk/install.aspx", null);

            string empty = app.Request("cmsdesk/install.aspx", WebApplication.PostBack(page, "__EVENTTARGET", "btnInstallDB", "Database", "radUseExisting", "txtExistingDatabaseName", "cms"));
            Assert.Contains("Please enter the SQL Server name.", empty);

            // Posting from the refused answer keeps its form state. The np: prefix in the server
            // name brings the named-pipe refusal of this platform, so the error is shown without
            // any SQL Server being reached.
            string unreachable = app.Request("cmsdesk/install.aspx", WebApplication.PostBack(empty, "__EVENTTARGET", "btnInstallDB", "Database", "radUseExisting", "txtExistingDatabaseName", "cms", "txtServerName", "np:sqlserver"));
            Assert.Contains("<span id=\"lblError\" style=\"color:Red;\">Access to remote named pipes is not supported on this platform.</span>", unreachable);
            Assert.Contains("Database setup", unreachable);
        }
    }
}
