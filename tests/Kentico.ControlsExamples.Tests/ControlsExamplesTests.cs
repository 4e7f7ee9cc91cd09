/*
 * Starts the controls examples application once per class and checks its pages through requests
 * whose responses are text beginning with the status code. Open makes sure the start page links to
 * a page before requesting it. PostBack copies a page's hidden inputs and adds the chosen fields,
 * imitating a form submit. Several tests sign in through the logon form before acting. The image
 * selector test walks through the desk's file manager by following frame src attributes and
 * Location headers, then deletes the uploaded file in finally.
 */
using System.Collections.Specialized;
using System.Text.RegularExpressions;
using Kentico.TestHost;
using Xunit;

namespace Kentico.ControlsExamples.Tests
{
    /// <summary>
    /// The controls examples (020), each page opened from the start page and shown on the sample
    /// data, begun behind the licence check.
    /// </summary>
    public class ControlsExamplesTests : IClassFixture<ControlsExamplesTests.Site>
    {
        /// <summary>
        /// Created once by xUnit and shared by every test of the class.
        /// </summary>
        public class Site
        {
            public readonly WebApplication App = WebApplication.Start("020_ControlsExamplesVB", true);
        }

        readonly WebApplication app;

        public ControlsExamplesTests(Site site)
        {
            app = site.App;
        }

        /// <summary>
        /// Fails the test unless default.aspx contains an href with exactly this link, then returns
        /// the GET response for it; for example, Open("viewDocument.aspx?idpath=/4/5") needs that
        /// exact href on the start page.
        /// </summary>
        string Open(string link)
        {
            Assert.Contains("href=\"" + link + "\"", app.Request("default.aspx", null));
            return app.Request(link, null);
        }

        /// <summary>
        /// Posts the page's form back with its hidden fields and the given fields.
        /// </summary>
        string PostBack(string page, string shown, NameValueCollection fields)
        {
            NameValueCollection form = new NameValueCollection();
            // Picks up only hidden inputs whose attributes come in the order type, name, id,
            // value; the values are HTML-decoded because the page encodes them inside attributes.
            foreach (Match hidden in Regex.Matches(shown, "<input type=\"hidden\" name=\"([^\"]+)\" id=\"[^\"]*\" value=\"([^\"]*)\""))
            {
                form[hidden.Groups[1].Value] = System.Web.HttpUtility.HtmlDecode(hidden.Groups[2].Value);
            }
            // The given fields are applied after the hidden ones, so they replace any hidden field
            // with the same name.
            foreach (string key in fields)
            {
                form[key] = fields[key];
            }
            return app.Request(page, form);
        }

        /// <summary>
        /// Each row names a link on the start page and two fragments from the sample data that its
        /// response must contain; for example, the calendar rows expect the month heading and a
        /// news title.
        /// </summary>
        [Theory]
        [InlineData("BasicCalendar.aspx", "2006 March", "Nokia 6680 now in stock")]
        [InlineData("CMSCalendar.aspx", "2006 March", "Nokia 6680 now in stock")]
        [InlineData("BasicMultiColumnTable.aspx", "<td class=\"MulticolumnTableFirstRow\">Bluetooth headset HS-3</td>", "USD 19.9")]
        [InlineData("BasicTabControl.aspx", "<a href=\"Page1.htm\" target=\"_blank\" class=\"TabControlLink\">&nbsp;Home&nbsp;</a>", "Page3.htm")]
        [InlineData("CMSBreadCrumbs.aspx", "<a href=\"/products/nokia.aspx\" class=\"CMSBreadCrumbsLink\">Nokia</a>", "<span class=\"CMSBreadCrumbsCurrentItem\">Nokia 6230i</span>")]
        [InlineData("CMSDataGrid.aspx", "<td>Bluetooth headset HS-3</td><td>59</td>", "<td>Car charger</td><td>19.9</td>")]
        [InlineData("CMSDataList.aspx", "<b>Nokia 6230i</b> 249.00 USD", "<b>Nokia 6680</b> 449.00 USD")]
        [InlineData("CMSDocumentComparison.aspx", "<option value=\"12\">Bluetooth headset HS-3</option>", "<option value=\"11\">Car charger</option>")]
        [InlineData("CMSForm.aspx", "name=\"CMSForm1$ctl00$NewsTitle\"", "name=\"CMSForm1$ctl00$btnOK\" value=\"OK\" id")]
        [InlineData("CMSImageSelector.aspx", "/cmsdesk/filemanager/FileManagerFrameset.aspx?style=selectpicturepath", "id=\"Button1\"")]
        [InlineData("CMSListMenu.aspx", "<li class=\"HorizontalCMSListMenuHighlightedLI\"><a href=\"/products.aspx\"", "<a href=\"/products/nokia.aspx\" class=\"DropDownCMSListMenuLink\">Nokia</a>")]
        [InlineData("CMSMenu.aspx", "<li class=\"CMSMenuHighlightedLI\" style=\"position:relative;\"", ">Nokia</a>")]
        [InlineData("CMSRepeater.aspx", "<a href=\"viewDocument.aspx?idpath=/4/5\">Nokia 6680 now in stock</a>", "Items shown: 2")]
        [InlineData("CMSSearch.aspx", "name=\"CMSSearchDialog1$txtSearchFor\"", "<div id=\"CMSSearchResults1\">")]
        [InlineData("CMSSiteMap.aspx", "<a href=\"/news.aspx\" class=\"CMSSiteMapLink\">News</a>", "<a href=\"/products/nokia.aspx\" class=\"CMSSiteMapLink\">Nokia</a>")]
        [InlineData("CMSTabControl.aspx", "<td class=\"TabControlSelected\" onclick=\"BasicTabControl_SelectTab('CMSTabControl1_tabs', this); \"><a href=\"/products.aspx\"", "<a href=\"/products/nokia.aspx\" class=\"TabControlLink\">Nokia</a>")]
        [InlineData("CMSTreeMenu.aspx", "<a href=\"/products.aspx\" class=\"CMSTreeMenuLink\">Products</a>", "<span class=\"CMSTreeMenuSelectedLink\">Nokia</span>")]
        [InlineData("CMSViewer.aspx", "<h1>Featured product: Nokia 6230i</h1>", "free car charger")]
        [InlineData("CMSViewerTransformation.aspx", "<a href=\"viewDocument.aspx?idpath=/4/6\">Our online store is open</a>", "<h2>Our online store is open</h2>")]
        [InlineData("DateTimePicker.aspx", "name=\"DateTimePicker1$_TextBox\"", "/cmsdesk/calendar/calendar.aspx?seldate=")]
        [InlineData("FreeTextBox.aspx", "&lt;p&gt;Welcome to the &lt;b&gt;Mobile Store&lt;/b&gt;.&lt;/p&gt;</textarea>", "id=\"btnShow\"")]
        [InlineData("LogonForm.aspx", "class=\"LogonFormUserNameTextBox\"", "value=\"Log on\"")]
        [InlineData("QueryDataGrid.aspx", "<td>Car charger</td><td>19.9</td>", "<td>administrator</td><td>Global Administrator</td>")]
        [InlineData("QueryDataList.aspx", "<b>Nokia 6230i</b>", "<b>Nokia 6680</b>")]
        [InlineData("QueryRepeater.aspx", "<b>Bluetooth headset HS-3</b> 59.00 USD", "<b>Car charger</b> 19.90 USD")]
        [InlineData("SignOutButton.aspx", "Signed in user: <span id=\"lblUserName\">", "value=\"Sign out\"")]
        [InlineData("TestMenuItemOrder.aspx", "<a href=\"/home.aspx\" class=\"CMSTreeMenuLink\">Home</a>", "<a href=\"/products.aspx\" class=\"HorizontalCMSListMenuLink\">Products</a>")]
        [InlineData("viewDocument.aspx?idpath=/4/5", "Nokia 6680 now in stock", "<div id=\"CMSViewer1\">")]
        public void PageFromTheStartPageShowsItsControlOnTheSampleData(string link, string shown, string alsoShown)
        {
            string page = Open(link);

            // The status is checked first, so an error page fails here rather than on a missing
            // fragment.
            Assert.StartsWith("200", page);
            Assert.Contains(shown, page);
            Assert.Contains(alsoShown, page);
        }

        [Fact]
        public void PhoneListShowsThePhotoFromTheFilesFolder()
        {
            // The image src is root-relative; the capture drops the leading '/' so that it can be
            // requested as an app-relative path.
            string photo = Regex.Match(Open("CMSDataList.aspx"), "<img src=\"/([^\"]+)\" alt=\"Nokia 6680\"").Groups[1].Value;

            Assert.Equal("files/phones/nokia6680.jpg", photo);
            Assert.StartsWith("200", app.Request(photo, null));
        }

        /// <summary>
        /// The header's link to the application root (~/) is resolved by Global's output filter.
        /// </summary>
        [Fact]
        public void StartPageShowsTheHeaderWhoseLinksTheOutputFilterResolves()
        {
            Assert.Contains("<iframe src=\"Header.aspx\"", app.Request("default.aspx", null));
            Assert.Contains("<a href=\"/default.aspx\" target=\"_top\">All examples</a>", app.Request("Header.aspx", null));
        }

        /// <summary>
        /// The Basic* pages that open SqlConnection themselves need a real SQL Server: linked, they
        /// fail only at opening the connection (followed through the code).
        /// </summary>
        [Theory]
        [InlineData("BasicDataGrid.aspx")]
        [InlineData("BasicDataList.aspx")]
        [InlineData("BasicRepeater.aspx")]
        public void BasicPageOpeningSqlConnectionFailsOnlyAtTheConnection(string link)
        {
            // These pages must answer 500 with a stack trace that names SqlConnection.Open.
            string page = Open(link);

            Assert.StartsWith("500", page);
            Assert.Contains("System.Data.SqlClient.SqlConnection.Open", page);
        }

        [Fact]
        public void LogonSignsInAndTheSignOutButtonSignsOut()
        {
            string logon = app.Request("LogonForm.aspx", null);
            // The logon inputs are posted under their generated names ctl01 and ctl03, with
            // administrator and an empty value; a successful logon redirects with a 302 to the
            // sign-out page.
            string signedIn = PostBack("LogonForm.aspx", logon, new NameValueCollection { { "LogonForm1$ctl01", "administrator" }, { "LogonForm1$ctl03", "" }, { "LogonForm1$btnSubmit", "Log on" } });
            Assert.StartsWith("302", signedIn);
            Assert.Contains("Location: /SignOutButton.aspx", signedIn);

            string shown = app.Request("SignOutButton.aspx", null);
            Assert.Contains("<span id=\"lblUserName\">administrator</span>", shown);

            // Signing out also redirects, back to the logon form, and a fresh request then shows
            // an empty user label.
            string signedOut = PostBack("SignOutButton.aspx", shown, new NameValueCollection { { "SignOutButton1", "Sign out" } });
            Assert.Contains("Location: /LogonForm.aspx", signedOut);
            Assert.Contains("<span id=\"lblUserName\"></span>", app.Request("SignOutButton.aspx", null));
        }

        [Fact]
        public void SearchFindsTheDocumentsOfThePhrase()
        {
            string dialog = app.Request("CMSSearch.aspx", null);
            // The dialog redirects to itself with the phrase and mode in the query; the results
            // are then read with a separate GET that also carries the scope.
            string posted = PostBack("CMSSearch.aspx", dialog, new NameValueCollection { { "CMSSearchDialog1$txtSearchFor", "online shop" }, { "CMSSearchDialog1$drpSearchMode", "2" }, { "CMSSearchDialog1$drpSearchScope", "0" }, { "CMSSearchDialog1$btnSearch", "Go" } });
            Assert.Contains("Location: /CMSSearch.aspx?searchtext=online+shop&searchmode=2", posted);

            string results = app.Request("CMSSearch.aspx?searchtext=online+shop&searchmode=2&searchscope=0", null);

            // The result link encodes the slashes of the idpath as %2f, and the other news
            // document must not appear.
            Assert.Contains("<a href=\"viewDocument.aspx?idpath=%2f4%2f6\">Our online store is open</a>", results);
            Assert.DoesNotContain("Nokia 6680 now in stock", results);
        }

        [Fact]
        public void CMSFormSavesTheEditedDocumentAsTheSignedInUser()
        {
            string logon = app.Request("LogonForm.aspx", null);
            // Signs in first so that the save is done as the administrator; the logon response is
            // not checked here.
            PostBack("LogonForm.aspx", logon, new NameValueCollection { { "LogonForm1$ctl01", "administrator" }, { "LogonForm1$ctl03", "" }, { "LogonForm1$btnSubmit", "Log on" } });
            string form = app.Request("CMSForm.aspx", null);
            // Posts every field of the news form; the date goes into the inner text box of the
            // date-time picker.
            string saved = PostBack("CMSForm.aspx", form, new NameValueCollection { { "CMSForm1$ctl00$NewsTitle", "Our online store is open now" }, { "CMSForm1$ctl00$NewsReleaseDate$_TextBox", "2/1/2006 9:00:00 AM" }, { "CMSForm1$ctl00$NewsSummary", "Open." }, { "CMSForm1$ctl00$NewsText", "<p>Order online.</p>" }, { "CMSForm1$ctl00$btnOK", "OK" } });

            Assert.StartsWith("200", saved);
            Assert.Contains("The changes were saved.", saved);
            // The class keeps versions: the edit is the document's new version, shown when opened again.
            Assert.Contains("value=\"Our online store is open now\"", app.Request("CMSForm.aspx", null));
        }

        [Fact]
        public void ComparisonShowsTheAddedProductsSideBySide()
        {
            string page = app.Request("CMSDocumentComparison.aspx", null);
            // Each add posts back on the page returned by the one before it, so the second add
            // carries the state of the first in the hidden fields.
            page = PostBack("CMSDocumentComparison.aspx", page, new NameValueCollection { { "CMSDocumentComparison1$drpDocuments", "12" }, { "CMSDocumentComparison1$btnAdd", "Add to comparison" } });
            page = PostBack("CMSDocumentComparison.aspx", page, new NameValueCollection { { "CMSDocumentComparison1$drpDocuments", "11" }, { "CMSDocumentComparison1$btnAdd", "Add to comparison" } });

            // The columns follow the order in which the products were added: 12, then 11.
            Assert.Contains("<td class=\"MulticolumnTableFirstRow\">Bluetooth headset HS-3</td><td class=\"MulticolumnTableFirstRow\">Car charger</td>", page);
            Assert.Contains("<td>USD 59</td><td>USD 19.9</td>", page);
        }

        /// <summary>
        /// The selector's button opens the desk's file manager (after signing in); choosing a picture
        /// there writes its path and preview into the selector, and the page shows the chosen path.
        /// </summary>
        [Fact]
        public void ImageSelectorTakesThePictureChosenInTheDesksFileManager()
        {
            // The uploaded file ends up at this path; it is deleted in finally so that reruns
            // start without it.
            string picture = System.IO.Path.Combine(WebApplication.RepositoryRoot, "002_KenticoCMSCMSDesk/src/files/selected.gif");
            try
            {
                string selector = Open("CMSImageSelector.aspx");
                // The selector HTML is decoded first because the window.open URL sits encoded
                // inside an attribute; the capture drops the leading '/'.
                string fileManager = Regex.Match(System.Web.HttpUtility.HtmlDecode(selector), "window.open\\('/([^']*)'").Groups[1].Value;
                // Before sign-in, the file manager redirects to the logon form with a return URL.
                Assert.Contains("Location: /LogonForm.aspx?ReturnUrl=", app.Request(fileManager, null));
                string logon = app.Request("LogonForm.aspx", null);
                PostBack("LogonForm.aspx", logon, new NameValueCollection { { "LogonForm1$ctl01", "administrator" }, { "LogonForm1$ctl03", "" }, { "LogonForm1$btnSubmit", "Log on" } });

                const string newItem = "cmsdesk/filemanager/FileManagerNew.aspx?idpath=/";
                // Bytes uploaded as selected.gif; the assertions check only paths and messages,
                // not the picture.
                byte[] gif = System.Convert.FromBase64String("R0lGODlhAQABAIAAAP///wAAACH5BAEAAAAALAAAAAABAAEAAAICRAEAOw==");
                // Posts the new-item form with the file option chosen, plus a file part named
                // upload under the name selected.gif.
                Assert.Contains("The file was uploaded.", app.Request(newItem, WebApplication.PostBack(app.Request(newItem, null), "NewItem", "radFile", "btnOK", "OK"), "upload", "selected.gif", gif));

                // The tree frame's src is relative to the filemanager folder, and its query string
                // is reused for the listing below.
                string tree = "cmsdesk/filemanager/" + Regex.Match(app.Request(fileManager, null), "name=\"tree\" src=\"([^\"]*)\"").Groups[1].Value;
                Assert.StartsWith("200", app.Request(tree, null));
                // Listing the uploaded file answers with a redirect, and its Location without the
                // leading '/' is the view page.
                string listing = "cmsdesk/filemanager/FileManagerListing.aspx?idpath=/selected.gif&" + tree.Substring(tree.IndexOf('?') + 1);
                string view = Regex.Match(app.Request(listing, null), "Location: /(\\S*)").Groups[1].Value;
                // The header src is HTML-decoded, turning &amp; back into &, before it is
                // requested.
                string header = "cmsdesk/filemanager/" + System.Web.HttpUtility.HtmlDecode(Regex.Match(app.Request(view, null), "name=\"header\" src=\"([^\"]*)\"").Groups[1].Value);
                string chosen = app.Request(header, null);
                // The header's script writes the chosen path and the preview URL into the
                // selector's fields.
                Assert.Contains("getElementById('CMSImageSelector1_txtImagePath').value = '/selected.gif';", chosen);
                Assert.Contains("getElementById('CMSImageSelector1_imgPreview').src = '/files/selected.gif';", chosen);

                // Posts on the selector page fetched before sign-in, with the path that the file
                // manager's script writes.
                string shown = PostBack("CMSImageSelector.aspx", selector, new NameValueCollection { { "CMSImageSelector1$txtImagePath", "/selected.gif" }, { "Button1", "Show selected path" } });
                Assert.Contains("Selected path: <span id=\"lblSelectedPath\">/selected.gif</span>", shown);
                Assert.Contains("id=\"CMSImageSelector1_imgPreview\" src=\"/files/selected.gif\"", shown);
                // The preview image must be visible once a path is set.
                Assert.DoesNotContain("display:none", shown);
            }
            finally
            {
                System.IO.File.Delete(picture);
            }
        }

        /// <summary>
        /// The picker's button is the desk's calendar image and opens the desk's calendar on the
        /// box's date, with the time box and the empty choice; its OK writes the value into the box.
        /// </summary>
        [Fact]
        public void DateTimePickerOpensTheDesksCalendarWhoseOKWritesTheValueIntoTheBox()
        {
            // Decoded so that the script inside the attributes can be matched as plain text.
            string picker = System.Web.HttpUtility.HtmlDecode(Open("DateTimePicker.aspx"));
            Assert.Contains("<img align=\"middle\" src=\"/cmsdesk/calendar/calendar.gif\"", picker);
            Assert.Contains("Content-Type: image/gif", app.Request("cmsdesk/calendar/calendar.gif", null));
            // Captures the calendar URL in front of the box's value and the JavaScript-escaped
            // rest of the URL after it.
            Match open = Regex.Match(picker, "window.open\\('/(cmsdesk/calendar/calendar.aspx\\?seldate=)'\\+ document.getElementById\\('DateTimePicker1__TextBox'\\).value \\+'([^']*)'");
            // Inserts "2/1/2006 9:00:00 AM", URL-encoded, as the box's value and turns the \x26
            // escapes back into '&', giving the URL the button would open.
            string calendar = open.Groups[1].Value + "2%2f1%2f2006+9%3a00%3a00+AM" + open.Groups[2].Value.Replace("\\x26", "&");
            string shown = app.Request(calendar, null);
            Assert.Contains(">February 2006<", shown);
            // Day 1 is rendered with the selected style, linked to a postback of the calendar
            // control.
            Assert.Contains("style=\"background-color:Silver;color:White;width:14%;\"><a href=\"javascript:__doPostBack('calDate','2223')\" style=\"color:White\">1</a>", shown);
            Assert.Contains("<input type=\"text\" value=\"09:00:00\" name=\"txtTime\"", shown);
            Assert.Contains("name=\"btnEmpty\"", shown);

            // Only the time is changed and the date comes from seldate; OK answers with a script
            // that writes the combined value into the opener's box and closes the window.
            string ok = PostBack(calendar, shown, new NameValueCollection { { "txtTime", "14:05" }, { "btnOK", "OK" } });
            Assert.Contains("window.opener.document.getElementById('DateTimePicker1__TextBox').value = '2/1/2006 14:05:00'; window.close();", ok);
        }
    }
}
