using System;
using System.Diagnostics;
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
