/*
 * Checks sign-in on applications started for the purpose, and, through the shared signed-in Desk
 * fixture, the main frameset, its header tabs and the content tree. Tests that need a different
 * start or a failed logon start their own application and leave the fixture untouched.
 */
using Kentico.TestHost;
using Xunit;

namespace Kentico.CMSDesk.Tests
{
    public class SignInTests : IClassFixture<Desk>
    {
        readonly Desk desk;

        public SignInTests(Desk desk)
        {
            this.desk = desk;
        }

        [Fact]
        public void StartedPlainlyTheLogonShowsTheLicenceError()
        {
            // Started without the licence flag, the logon page shows the licence error and a
            // sign-in gets no redirect, where Desk's constructor expects a 302 answer.
            WebApplication app = WebApplication.Start("002_KenticoCMSCMSDesk");

            Assert.Contains("Your license key has wrong format.", app.Request("cmsdesk/logon.aspx", null));
            Assert.DoesNotContain("Location:", Desk.SignIn(app, "administrator", ""));
        }

        [Fact]
        public void WrongPasswordIsRefusedWithTheLogonFormsMessage()
        {
            WebApplication app = WebApplication.Start("002_KenticoCMSCMSDesk", true);

            string page = Desk.SignIn(app, "administrator", "wrong");

            Assert.StartsWith("200", page);
            Assert.Contains("LogonFormErrorLabel\">The logon failed. Please check your user name and password.", page);
        }

        [Fact]
        public void MainFramesetShowsTheTabsThatThePermissionsAllow()
        {
            Assert.Contains("name=\"header\" src=\"Header.aspx", desk.Open("cmsdesk/default.aspx"));

            string header = desk.Open("cmsdesk/Header.aspx");

            Assert.Contains("User:&nbsp;administrator", header);
            // Each tab appears in the header as a location.href script, with its apostrophe
            // HTML-encoded as &#39;.
            foreach (string tab in new[] { "MyDesk/MyDeskFrameset.aspx", "content/contentframeset.aspx", "tools/toolsframeset.aspx", "administration/administrationframeset.aspx", "metadesigner/metadesignerframeset.aspx" })
            {
                Assert.Contains("location.href=&#39;" + tab, header);
            }
        }

        [Fact]
        public void ContentTreeShowsTheSampleTreeAndExpandsIt()
        {
            Assert.Contains("ExpandNode(\"/\", \"/\")", desk.Open("cmsdesk/content/tree.aspx"));

            string root = desk.Open("cmsdesk/content/TreeData.aspx?nodeid=/&action=expandnode");
            Assert.Contains(">Home<", root);
            Assert.Contains(">News<", root);
            Assert.Contains(">Products<", root);

            // Expanding node /7 returns its children, among them Nokia.
            string products = desk.Open("cmsdesk/content/TreeData.aspx?nodeid=/7&value=/7&action=expandnode");
            Assert.Contains(">Nokia<", products);
        }
    }
}
