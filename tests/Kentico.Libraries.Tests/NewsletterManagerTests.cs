using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using Kentico.CMS.Newsletter;
using Kentico.CMS.TreeEngine;
using Kentico.TestHost;
using Xunit;

namespace Kentico.Libraries.Tests
{
    /// <summary>
    /// The newsletter manager as a library on a new copy of the sample database, behind the licence
    /// check (the test's own act), in an application domain of its own with the settings of
    /// app.config: a request context made by another test switches a domain to the web's settings.
    /// </summary>
    public class NewsletterRun : MarshalByRefObject
    {
        readonly TreeProvider tree;

        public static NewsletterRun Start()
        {
            AppDomain domain = AppDomain.CreateDomain("newsletter", null, AppDomain.CurrentDomain.SetupInformation);
            return (NewsletterRun)domain.CreateInstanceAndUnwrap(typeof(NewsletterRun).Assembly.FullName, typeof(NewsletterRun).FullName);
        }

        public NewsletterRun()
        {
            Directory.SetCurrentDirectory(AppDomain.CurrentDomain.BaseDirectory);
            string root = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."));
            File.Delete("newsletter.db");
            SqlServerStandIn.DataConnection.CreateDatabase("newsletter.db", Path.Combine(root, "002_KenticoCMSCMSDesk", "src", "cmsdesk", "SQL"));
            typeof(Kentico.LicenseProvider.LicenseManager).GetField("mLicenseWasCheckedOK", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, true);
            tree = new TreeProvider();
        }

        /// <summary>
        /// Inserts an issue of the sample newsletter; returns its node ID.
        /// </summary>
        public int NewIssue(string subject, DateTime releaseDate)
        {
            TreeNode issue = new TreeNode("cms.newsletterissue", tree);
            issue.SetValue("NodeName", subject);
            issue.SetValue("NodeAlias", subject);
            issue.SetValue("NewsletterSubject", subject);
            issue.SetValue("NewsletterBody", "<p>" + subject + "</p>");
            issue.SetValue("NewsletterReleaseDate", releaseDate);
            issue.Insert("/newsletters/Mobile Store news", TreePathTypeEnum.Explicit);
            return Convert.ToInt32(issue.GetValue("NodeID"));
        }

        public void SendAllScheduledIssues(string webApplicationRootUrl)
        {
            new NewsletterManager(tree).SendAllScheduledIssues(webApplicationRootUrl);
        }

        public object GetValue(int nodeId, string columnName)
        {
            return tree.SelectSingleNode(nodeId).GetValue(columnName);
        }

        public int EmailsToBeSent()
        {
            return tree.Connection.ExecuteQuery("CMS.NewsletterEmail.SelectEmailsToBeSend", null).Tables[0].Rows.Count;
        }
    }

    public class NewsletterManagerTests
    {
        /// <summary>
        /// Issues whose release date has passed get an e-mail per subscriber scheduled, and the
        /// scheduled e-mails (with the one of the sample data that failed) are sent to the SMTP sink
        /// on 127.0.0.1:25; an issue released later waits.
        /// </summary>
        [Fact]
        public void ScheduledIssuesAreSentToTheSubscribers()
        {
            NewsletterRun run = NewsletterRun.Start();
            int due = run.NewIssue("Summer offers", DateTime.Now.AddHours(-1));
            int later = run.NewIssue("Autumn offers", DateTime.Now.AddDays(7));
            string mails = Path.Combine(Path.GetTempPath(), "newsletter-mails-" + Guid.NewGuid().ToString("N"));
            Process sink = WebApplication.StartSmtpSink(mails);
            try
            {
                run.SendAllScheduledIssues("http://127.0.0.1/");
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
            Assert.Equal(1, Convert.ToInt32(run.GetValue(due, "NewsletterSentEmails")));
            Assert.Null(run.GetValue(later, "NewsletterTimeReleased"));
            Assert.Equal(0, run.EmailsToBeSent());
        }

    }
}
