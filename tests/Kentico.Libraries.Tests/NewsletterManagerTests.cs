using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Reflection;
using Kentico.CMS.Newsletter;
using Kentico.CMS.TreeEngine;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Kentico.Libraries.Tests
{
    /// <summary>
    /// The newsletter manager as a library on a new copy of the sample database (the settings of
    /// app.config) and behind the licence check (the test's own act), its mails going to the SMTP sink on 127.0.0.1:25.
    /// </summary>
    public class NewsletterManagerTests
    {
        readonly TreeProvider tree;

        public NewsletterManagerTests()
        {
            // Outside a request: the metadata folder is relative to the working directory.
            System.Web.HttpContext.Current = null;
            Directory.SetCurrentDirectory(AppDomain.CurrentDomain.BaseDirectory);
            string root = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."));
            File.Delete("newsletter.db");
            SqlServerStandIn.DataConnection.CreateDatabase("newsletter.db", Path.Combine(root, "002_KenticoCMSCMSDesk", "src", "cmsdesk", "SQL"));
            typeof(Kentico.LicenseProvider.LicenseManager).GetField("mLicenseWasCheckedOK", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, true);
            tree = new TreeProvider();
        }

        TreeNode NewIssue(string subject, DateTime releaseDate)
        {
            TreeNode issue = new TreeNode("cms.newsletterissue", tree);
            issue.SetValue("NodeName", subject);
            issue.SetValue("NodeAlias", subject);
            issue.SetValue("NewsletterSubject", subject);
            issue.SetValue("NewsletterBody", "<p>" + subject + "</p>");
            issue.SetValue("NewsletterReleaseDate", releaseDate);
            issue.Insert("/newsletters/Mobile Store news", TreePathTypeEnum.Explicit);
            return issue;
        }

        /// <summary>
        /// Issues whose release date has passed get an e-mail per subscriber scheduled, and the
        /// scheduled e-mails (with the one of the sample data that failed) are sent; an issue
        /// released later waits.
        /// </summary>
        [Fact]
        public void ScheduledIssuesAreSentToTheSubscribers()
        {
            NewIssue("Summer offers", DateTime.Now.AddHours(-1));
            TreeNode later = NewIssue("Autumn offers", DateTime.Now.AddDays(7));
            string mails = Path.Combine(Path.GetTempPath(), "newsletter-mails-" + Guid.NewGuid().ToString("N"));
            Process sink = StartSmtpSink(mails);
            try
            {
                new NewsletterManager(tree).SendAllScheduledIssues("http://127.0.0.1/");
            }
            finally
            {
                sink.Kill();
            }

            string[] sent = Directory.GetFiles(Path.Combine(mails, "new")).Select(File.ReadAllText).ToArray();
            Assert.Equal(2, sent.Length);
            Assert.All(sent, mail => Assert.Contains("To: john.smith@example.com", mail));
            Assert.Contains(sent, mail => mail.Contains("Subject: Summer offers") && mail.Contains("NewsletterUnsubscribe.aspx?Email=john.smith@example.com&SubscriberID=1&NewsletterID=1"));
            Assert.Contains(sent, mail => mail.Contains("Subject: New phones in March"));
            Assert.Equal(1, Convert.ToInt32(tree.SelectSingleNode("/newsletters/Mobile Store news/Summer offers", TreePathTypeEnum.Single).GetValue("NewsletterSentEmails")));
            Assert.Null(tree.SelectSingleNode(Convert.ToInt32(later.GetValue("NodeID"))).GetValue("NewsletterTimeReleased"));
            Assert.Empty(tree.Connection.ExecuteQuery("CMS.NewsletterEmail.SelectEmailsToBeSend", null).Tables[0].Rows);
        }

        /// <summary>
        /// Starts Debian's aiosmtpd on the SMTP server of app.config, keeping the mails in the
        /// Maildir folder.
        /// </summary>
        static Process StartSmtpSink(string folder)
        {
            Process sink = Process.Start(new ProcessStartInfo("/usr/bin/python3", "-m aiosmtpd -n -l 127.0.0.1:25 -c aiosmtpd.handlers.Mailbox " + folder) { UseShellExecute = false });
            for (int i = 0; i < 100; i++)
            {
                try
                {
                    new TcpClient("127.0.0.1", 25).Close();
                    return sink;
                }
                catch (SocketException)
                {
                    System.Threading.Thread.Sleep(100);
                }
            }
            sink.Kill();
            throw new InvalidOperationException("The SMTP sink did not start.");
        }
    }
}
