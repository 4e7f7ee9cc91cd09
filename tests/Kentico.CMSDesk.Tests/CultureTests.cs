/*
 * Drives the content desk of an application started with multilingual support through
 * culture-version scenarios, sending requests and following the Location headers of redirect
 * answers from page to page. Each test creates or asks for a German or French version of an
 * existing English document and checks the listings, edit forms or messages that result. All tests
 * but the last share one MultilingualDesk fixture, so documents saved by one test remain for the
 * others. The last test starts its own application with translated parents turned off and signs in
 * to it.
 */
using System.Linq;
using System.Text.RegularExpressions;
using Kentico.TestHost;
using Xunit;

namespace Kentico.CMSDesk.Tests
{
    /// <summary>
    /// The desk with multilingual support switched on in its web.config.
    /// </summary>
    public class MultilingualDesk : Desk
    {
        public MultilingualDesk() : base(WebApplication.Start("002_KenticoCMSCMSDesk", "CMSUseMultilingualSupport", "true"))
        {
        }
    }

    /// <summary>
    /// A document of the sample data's English culture opened in its German one.
    /// </summary>
    public class CultureTests : IClassFixture<MultilingualDesk>
    {
        /// <summary>
        /// View frameset of the document at node path /16/18/19 in culture de-de. Opening it while
        /// no German version exists redirects to the new culture version page, as the first test
        /// asserts.
        /// </summary>
        const string Contact = "cmsdesk/content/viewframeset.aspx?idpath=/16/18/19&culture=de-de";
        readonly Desk desk;

        public CultureTests(MultilingualDesk desk)
        {
            this.desk = desk;
        }

        /// <summary>
        /// Returns the page of the desk that the answer redirects to.
        /// </summary>
        static string Follow(string answer)
        {
            // Captures what follows "Location: /" up to the line end and drops the leading slash,
            // so the result can be handed straight back to Request or Open, which every call here
            // passes without it. With no such header the group value is empty, and the caller's
            // next assertion or request gets an empty path.
            return Regex.Match(answer, "Location: /(cmsdesk/content/[^\n]*)").Groups[1].Value;
        }

        [Fact]
        public void NewCultureVersionCreatesTheTranslatedDocumentAndItsParent()
        {
            string url = Follow(desk.App.Request(Contact, null));
            Assert.StartsWith("cmsdesk/content/NewCultureVersion.aspx?", url);
            // Posting Create redirects to the edit page of the new version, which in turn
            // redirects to the insert form requested next.
            string edit = Follow(desk.App.Request(url, WebApplication.PostBack(desk.Open(url), "btnCreateNew", "Create")));
            string insert = Follow(desk.App.Request(edit, null));
            Assert.Contains("The changes were saved.", desk.App.Request(insert, WebApplication.PostBack(desk.Open(insert), "txtMenuItemCaption", "Kontakt", "txtMenuItemOrder", "1", "drpMenuItemType", "pagetemplate", "txtPageTemplate", "Category.aspx", "btnOK", "OK")));

            Assert.Contains(">Kontakt</a>", desk.Open("cmsdesk/content/listing.aspx?idpath=/16/18&culture=de-de"));
            // The German caption must not appear in the English listing of the same parent.
            Assert.DoesNotContain("Kontakt", desk.Open("cmsdesk/content/listing.aspx?idpath=/16/18&culture=en-us"));
            string german = Follow(desk.Open("cmsdesk/content/edit.aspx?idpath=/16/18/19&culture=de-de"));
            Assert.Contains("value=\"Kontakt\"", desk.Open(german));
            Assert.Contains("The changes were saved.", desk.App.Request(german, WebApplication.PostBack(desk.Open(german), "txtPageTitle", "Mobile Store - Kontakt", "btnOK", "OK")));
            Assert.Contains("value=\"Mobile Store - Kontakt\"", desk.Open(german));
        }

        [Fact]
        public void PublishingAMissingCultureVersionAsksToCreateIt()
        {
            string url = Follow(desk.App.Request("cmsdesk/content/publish.aspx?idpath=/16/18/19&culture=fr-fr", null));
            Assert.StartsWith("cmsdesk/content/NewCultureVersion.aspx?idpath=/16/18/19&aliaspath=/en-us/", url);
        }

        [Theory]
        [InlineData("news_edit", "txtNewsTitle", "Opening", "txtNewsText", "Open", "txtNewsReleaseDate", "1/2/2006")]
        [InlineData("article_edit", "txtArticleName", "Offer", "txtArticleText", "Cheap")]
        [InlineData("phone_edit", "txtPhoneName", "N70", "txtPhoneWeight", "1", "txtPhoneStandByHours", "1", "txtPhoneTalkTimeHours", "1", "txtPhonePrice", "1")]
        public void CultureVersionMadeThroughTheClassEditPageIsTheSameDocument(string page, params string[] fields)
        {
            string insert = "cmsdesk/content/" + page + ".aspx?idpath=/16/18&action=insert";
            string[] form = fields.Concat(new[] { "btnOK", "OK" }).ToArray();
            string english = Regex.Match(desk.App.Request(insert, WebApplication.PostBack(desk.Open(insert), form), "upload", "", new byte[0]), "RefreshAfterInsert\\('(/16/18/\\d+)'").Groups[1].Value;
            string url = Follow(desk.App.Request("cmsdesk/content/viewframeset.aspx?idpath=" + english + "&culture=de-de", null));
            string german = Follow(desk.App.Request(Follow(desk.App.Request(url, WebApplication.PostBack(desk.Open(url), "btnCreateNew", "Create"))), null));
            // Resends the English form with one more pair for the first field name, so that name
            // appears twice, with the German title last.
            desk.App.Request(german, WebApplication.PostBack(desk.Open(german), form.Concat(new[] { fields[0], "Deutsch " + page }).ToArray()), "upload", "", new byte[0]);

            Assert.StartsWith("cmsdesk/content/" + page + ".aspx?idpath=/17/", Follow(desk.App.Request("cmsdesk/content/edit.aspx?idpath=" + english + "&culture=de-de", null)));
        }

        [Fact]
        public void WithoutTranslatedParentsTheParentIsAskedFor()
        {
            // Uses its own application rather than the shared fixture, so it signs in before any
            // request and fetches the form with app.Request instead of desk.Open.
            WebApplication app = WebApplication.Start("002_KenticoCMSCMSDesk", true, true, "CMSUseMultilingualSupport", "true", "CMSCreateTranslatedParentDocuments", "false");
            Desk.SignIn(app, "administrator", "");
            string url = Follow(app.Request(Contact, null));

            Assert.Contains("Please first create the culture version of the parent document:", app.Request(url, WebApplication.PostBack(app.Request(url, null), "btnCreateNew", "Create")));
        }
    }
}
