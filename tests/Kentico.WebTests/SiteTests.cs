/*
 * Tests the sample web site through WebApplication requests, whose response text begins with the
 * status code and includes headers such as Location. A fixture shared by the class serves the page
 * checks and the newsletter test, while the editing test starts its own instance for its logon.
 * The newsletter test runs an SMTP sink that writes each mail into a folder, takes the unsubscribe
 * link from the mail and follows it. A plain start, without the second argument, must fail with
 * the licence error.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Text.RegularExpressions;
using System.Web;
using Kentico.TestHost;
using Xunit;

namespace Kentico.WebTests
{
    /// <summary>
    /// The C# sample site (010) with the desk inside it, its pages reached by their friendly URLs.
    /// </summary>
    public class SiteTests : IClassFixture<SiteTests.Site>
    {
        /// <summary>
        /// Created once per class by xUnit and shared by all its tests, so the site starts only
        /// once.
        /// </summary>
        public class Site
        {
            public readonly WebApplication App = WebApplication.Start("010_WebProjectCS", true);
        }

        readonly WebApplication app;

        public SiteTests(Site site)
        {
            app = site.App;
        }

        [Fact]
        public void HomePageShowsNewsFeaturedProductAndProductsWithTheDocumentsTags()
        {
            string page = app.Request("default.aspx", null);

            Assert.StartsWith("200", page);
            // The title and the keywords and description meta tags come from the document's data
            // and must appear in this order, separated by \n.
            Assert.Contains("<title>Mobile Store - Home</title>\n<meta name=\"keywords\" content=\"mobile phones, accessories, Nokia\"/>\n<meta name=\"description\" content=\"Welcome to the Mobile Store.\"/>", page);
            Assert.Contains("<h1>Featured product: Nokia 6230i</h1>", page);
            Assert.Contains("<b>Nokia 6680 now in stock</b>", page);
            // Product links are the document's alias path with .aspx appended, with spaces left
            // unencoded.
            Assert.Contains("<a href=\"/products/Car charger.aspx\">Car charger</a>", page);
            Assert.Contains("<a href=\"/products/nokia/Nokia 6230i.aspx\">Nokia 6230i</a>", page);
            Assert.Contains("<a href=\"/products.aspx\" class=\"TabControlLink\">Products</a>", page);
        }

        [Fact]
        public void FriendlyUrlsShowTheCategoryPageForACategoryAndAProduct()
        {
            string category = app.Request("products/nokia.aspx", null);
            Assert.Contains("<title>Mobile Store - Nokia phones</title>", category);
            // The friendly URL is served by Category.aspx with the alias path as a query
            // parameter, which shows in the form's action.
            Assert.Contains("action=\"/Category.aspx?aliaspath=/products/nokia\"", category);
            Assert.Contains("<a href=\"/products/nokia/Nokia 6680.aspx\">Nokia 6680</a>", category);

            // In the request, the space in the document name is percent-encoded.
            string product = app.Request("products/nokia/Nokia%206680.aspx", null);
            Assert.Contains("<a href=\"/products/nokia.aspx\" class=\"CMSBreadCrumbsLink\">Nokia</a>", product);
            Assert.Contains("<h2>Nokia 6680</h2>", product);
            // The product page shows only the requested product, not its sibling in the same
            // category.
            Assert.DoesNotContain("Nokia 6230i.aspx", product);

            // A document without a menu item above it goes to the root, a path of no document
            // outside the menu items is not found.
            Assert.Contains("Location: /\n", app.Request("newsletters.aspx", null));
            Assert.StartsWith("404", app.Request("none/none.aspx", null));
        }

        [Fact]
        public void EditModeButtonOpensTheDeskPageOfTheDocumentAndTheSavedChangeShowsOnTheSite()
        {
            // A separate instance, so the logon session belongs to this test alone.
            WebApplication site = WebApplication.Start("010_WebProjectCS", true);
            string logon = site.Request("cmsdesk/logon.aspx", null);
            // PostBack is given the logon page just fetched together with name/value pairs for its
            // fields, so the page must be requested first; a successful logon answers with a 302
            // redirect.
            Assert.StartsWith("302", site.Request("cmsdesk/logon.aspx", WebApplication.PostBack(logon, "LogonForm1$ctl01", "administrator", "LogonForm1$ctl03", "", "LogonForm1$btnSubmit", "Log on")));
            // The desk header and the browse menu are fetched in this order before home.aspx,
            // which must then carry the edit buttons matched below.
            Assert.Contains("browse/default.aspx", site.Request("cmsdesk/Header.aspx", null));
            site.Request("cmsdesk/browse/browsemenu.aspx", null);

            string home = site.Request("home.aspx", null);
            Assert.Contains("window.open('/cmsdesk/content/BrowseAndEditFrameset.aspx?pathtype=aliaspath&path=' + path + '&mode=' + mode + '&classname=' + classname", home);
            // The button's three arguments (alias path, mode and class name) are captured and sent
            // as the frameset's path, mode and classname parameters, the same way the page's own
            // window.open script builds the URL.
            Match button = Regex.Match(home, @"title=""Edit"" onclick=""javascript:CMSShowDocument\('(/home/featuredproduct)', '(edit)', '(cms.article)'");
            Assert.True(button.Success);

            string frameset = site.Request("cmsdesk/content/BrowseAndEditFrameset.aspx?pathtype=aliaspath&path=" + button.Groups[1].Value + "&mode=" + button.Groups[2].Value + "&classname=" + button.Groups[3].Value, null);
            // The frame's src is HTML-encoded, so it is decoded before the edit page is requested
            // relative to cmsdesk/content.
            string edit = "cmsdesk/content/" + HttpUtility.HtmlDecode(Regex.Match(frameset, "src=\"(edit.aspx[^\"]*)\"").Groups[1].Value);
            // edit.aspx answers with a redirect whose Location gives the article editor's URL, and
            // for this document its idpath must be /2/3.
            string editor = Regex.Match(site.Request(edit, null), "Location: /(cmsdesk/content/article_edit.aspx[^\n]*)").Groups[1].Value;
            Assert.Contains("idpath=/2/3", editor);
            // The editor page is fetched to build a postback that changes the article name and
            // presses OK.
            site.Request(editor, WebApplication.PostBack(site.Request(editor, null), "txtArticleName", "Featured product: Nokia 6230i black", "btnOK", "OK"));

            // The saved name is rendered the next time the home page is requested.
            Assert.Contains("<h1>Featured product: Nokia 6230i black</h1>", site.Request("home.aspx", null));
        }

        [Fact]
        public void VisitorSubscribesOnTheHomePageAndUnsubscribesFromTheMailsLink()
        {
            // A unique folder per run, so only mails from this run are found in it.
            string mails = Path.Combine(Path.GetTempPath(), "site-mails-" + Guid.NewGuid().ToString("N"));
            Process sink = WebApplication.StartSmtpSink(mails);
            try
            {
                // An empty address is rejected, the first subscription succeeds, and repeating it
                // is reported as already subscribed.
                Assert.Contains("CMSNewsletterSubscriptionError\">Please enter a valid e-mail address.", Subscribe(""));
                Assert.Contains("CMSNewsletterSubscriptionInfo\">You have been subscribed to the newsletter.", Subscribe("visitor@example.com"));
                Assert.Contains("CMSNewsletterSubscriptionInfo\">You are already subscribed to this newsletter.", Subscribe("visitor@example.com"));

                // The sink stores each mail as a file in its new subfolder; the first file found
                // is read.
                string mail = File.ReadAllText(Directory.GetFiles(Path.Combine(mails, "new"))[0]);
                Assert.Contains("To: visitor@example.com", mail);
                // The link points at localhost, so only its path and query are kept and requested
                // from this application.
                string link = Regex.Match(mail, "href=\"http://localhost/(NewsletterUnsubscribe.aspx\\?[^\"]*)\"").Groups[1].Value;

                Assert.Contains("visitor@example.com has been unsubscribed from the newsletter Mobile Store news.", app.Request(link, null));
                // After unsubscribing, the same address subscribes again as a new subscriber.
                Assert.Contains("You have been subscribed to the newsletter.", Subscribe("visitor@example.com"));
            }
            finally
            {
                // Killed in finally, so a failing assert does not leave the sink process running.
                sink.Kill();
            }
        }

        /// <summary>
        /// Fetches the home page again before each postback, so the posted form comes from the
        /// current page; ctl04 takes the address and ctl10 is the subscribe button.
        /// </summary>
        string Subscribe(string email)
        {
            string home = app.Request("default.aspx", null);
            return app.Request("default.aspx", WebApplication.PostBack(home, "NewsletterSubscriptionDialog1$ctl04", email, "NewsletterSubscriptionDialog1$ctl10", "Subscribe"));
        }

        [Fact]
        public void StartedPlainlyTheHomePageShowsTheLicenceError()
        {
            // Started without the second argument, the home page fails with a 500 and the licence
            // format message.
            string page = WebApplication.Start("010_WebProjectCS").Request("default.aspx", null);

            Assert.StartsWith("500", page);
            Assert.Contains("Your license key has wrong format.", page);
        }
    }
}
