using System;
using System.Diagnostics;
using System.Net.Sockets;
using System.Text.RegularExpressions;
using Kentico.TestHost;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Kentico.CMSDesk.Tests
{
    /// <summary>
    /// The CMS web application begun behind the licence check, with the administrator signed in
    /// on the logon page.
    /// </summary>
    public class Desk
    {
        public readonly WebApplication App;

        public Desk() : this(WebApplication.Start("002_KenticoCMSCMSDesk", true))
        {
        }

        protected Desk(WebApplication app)
        {
            App = app;
            Assert.StartsWith("302", SignIn(App, "administrator", ""));
        }

        /// <summary>
        /// Posts the user name and password from the logon page; returns the answer.
        /// </summary>
        public static string SignIn(WebApplication app, string userName, string password)
        {
            string logon = app.Request("cmsdesk/logon.aspx", null);
            return app.Request("cmsdesk/logon.aspx", WebApplication.PostBack(logon, "LogonForm1$ctl01", userName, "LogonForm1$ctl03", password, "LogonForm1$btnSubmit", "Log on"));
        }

        /// <summary>
        /// Starts Debian's aiosmtpd on the SMTP server of web.config (127.0.0.1:25), keeping the
        /// mails in the Maildir folder.
        /// </summary>
        public static Process StartSmtpSink(string folder)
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

        /// <summary>
        /// Requests the page and checks that it is no error page.
        /// </summary>
        public string Open(string pathAndQuery)
        {
            string page = App.Request(pathAndQuery, null);
            Assert.True(page.StartsWith("200") || page.StartsWith("302"), pathAndQuery + ": " + Regex.Match(page, "exceptionMessage\">([^<]*)").Groups[1].Value + page.Substring(0, 3));
            return page;
        }
    }
}
