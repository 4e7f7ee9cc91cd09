/*
 * Tests the newsletter, e-commerce and forum pages of the tools module against the sample data,
 * all through one signed-in Desk fixture that xUnit shares across the class. A test opens a page
 * with Desk.Open, which fails on anything but a 200 or 302 answer. It then posts a form built from
 * that page by WebApplication.PostBack and checks the reopened page. The tests change shared data,
 * so several of them undo their change or find rows by their content rather than by their
 * position.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Text.RegularExpressions;
using Kentico.TestHost;
using Xunit;

namespace Kentico.CMSDesk.Tests
{
    /// <summary>
    /// Newsletters, e-commerce and forums of the tools module, on the sample newsletter, order and
    /// forum.
    /// </summary>
    public class ModulesTests : IClassFixture<Desk>
    {
        /// <summary>
        /// One Desk per test class, built once by xUnit through IClassFixture and handed to each
        /// test object; its sign-in precedes every request below.
        /// </summary>
        readonly Desk desk;

        public ModulesTests(Desk desk)
        {
            this.desk = desk;
        }

        /// <summary>
        /// Each row names a page and a fragment of its answer taken from the sample data. For
        /// example, subscriber 1 shows with its address and the Mobile Store news newsletter, order
        /// 1 with its Nokia 6230i line, and forum 1 with the name Phones.
        /// </summary>
        [Theory]
        [InlineData("cmsdesk/tools/Newsletters/SubscriberList.aspx", "href=\"EditNewsletters.aspx?subscriberid=1\"")]
        [InlineData("cmsdesk/tools/Newsletters/EditSubscriber.aspx?id=1", "value=\"john.smith@example.com\"")]
        [InlineData("cmsdesk/tools/Newsletters/EditNewsletters.aspx?subscriberid=1", "<td>Mobile Store news</td>")]
        [InlineData("cmsdesk/tools/Newsletters/AddNewsletter.aspx?subscriberid=1", "id=\"lstItems\"")]
        [InlineData("cmsdesk/content/ViewHeader.aspx?idpath=/13", "/cmsdesk/content/newslettercontainerview.aspx?idpath=/13")]
        [InlineData("cmsdesk/content/newslettercontainerview.aspx?idpath=/13&culture=&style=&ftbname=", "<td>Mobile Store news</td><td>1</td><td>1</td>")]
        [InlineData("cmsdesk/content/newsletterview.aspx?idpath=/13/14&culture=&style=&ftbname=", "<td>New phones in March</td>")]
        [InlineData("cmsdesk/content/IssueStatus.aspx?issueid=1", "Sending status of the issue New phones in March")]
        [InlineData("cmsdesk/tools/Ecommerce/Frameset.aspx", "Menu.aspx")]
        [InlineData("cmsdesk/tools/Ecommerce/Menu.aspx", "Configuration/ConfigurationFrameset.aspx")]
        [InlineData("cmsdesk/tools/Ecommerce/ShoppingCart.aspx", "action=\"/shop/StoreAdmin/login.aspx\"")]
        [InlineData("cmsdesk/tools/Ecommerce/Configuration/ConfigurationFrameset.aspx", "ConfigurationMenu.aspx")]
        [InlineData("cmsdesk/tools/Ecommerce/Configuration/ConfigurationMenu.aspx", "CountryList.aspx")]
        [InlineData("cmsdesk/tools/Ecommerce/Configuration/Settings.aspx", "name=\"COMDefaultCurrency\"")]
        [InlineData("cmsdesk/tools/Ecommerce/Configuration/CountryList.aspx", "href=\"EditCountry.aspx?id=3\"")]
        [InlineData("cmsdesk/tools/Ecommerce/Configuration/EditCountry.aspx?id=1", "value=\"United States\"")]
        [InlineData("cmsdesk/tools/Ecommerce/Configuration/StateList.aspx", "<td>Texas</td>")]
        [InlineData("cmsdesk/tools/Ecommerce/Configuration/EditState.aspx?countryID=1", "DataForm1")]
        [InlineData("cmsdesk/tools/Ecommerce/Configuration/OrderStatusList.aspx", "<td>New</td><td>new</td><td>No</td><td>Yes</td>")]
        [InlineData("cmsdesk/tools/Ecommerce/Configuration/EditOrderStatus.aspx?id=3", "value=\"completed\"")]
        [InlineData("cmsdesk/tools/Ecommerce/Customers/CustomerList.aspx", "href=\"../Orders/OrderList.aspx?customerid=1\"")]
        [InlineData("cmsdesk/tools/Ecommerce/Customers/EditCustomer.aspx?id=1", "value=\"john.smith@example.com\"")]
        [InlineData("cmsdesk/tools/Ecommerce/Orders/OrderList.aspx?customerid=1", "href=\"EditOrder.aspx?id=1\"")]
        [InlineData("cmsdesk/tools/Ecommerce/Orders/EditOrder.aspx?id=1", "<td>Nokia 6230i</td>")]
        [InlineData("cmsdesk/tools/Forums/ForumFrameset.aspx", "ForumsMenu.aspx")]
        [InlineData("cmsdesk/tools/Forums/ForumsMenu.aspx", "ForumModeratedPosts.aspx")]
        [InlineData("cmsdesk/tools/Forums/ForumGroupList.aspx", "href=\"ForumGroupList.aspx?forumid=1\">Phones</a>")]
        [InlineData("cmsdesk/tools/Forums/ForumGroupList.aspx?forumid=1", "Battery life of the 6680")]
        [InlineData("cmsdesk/tools/Forums/ForumGroupEdit.aspx?forumgroupid=1", "value=\"MobileStore\"")]
        [InlineData("cmsdesk/tools/Forums/ForumEdit.aspx?forumid=1", "value=\"Phones\"")]
        [InlineData("cmsdesk/tools/Forums/ForumModeratedPosts.aspx", "<td>Re: Battery life of the 6680</td>")]
        public void PageOpensWithItsContent(string url, string fragment)
        {
            // Open first fails the test on an answer that starts with neither 200 nor 302, naming
            // the page and the error text it found. A missing fragment here therefore means the
            // page rendered without the expected content.
            Assert.Contains(fragment, desk.Open(url));
        }

        /// <summary>
        /// Sends issue 1 twice. The first time no mail server is listening, and the status page
        /// keeps reporting the failure. The second time an SMTP sink is running; afterwards the
        /// failure row and the issue's status link both disappear, and the sink holds a mail to the
        /// subscriber.
        /// </summary>
        [Fact]
        public void ResentIssueFailsWithoutTheMailServerAndReachesIt()
        {
            const string status = "cmsdesk/content/IssueStatus.aspx?issueid=1", issues = "cmsdesk/content/newsletterview.aspx?idpath=/13/14&culture=&style=&ftbname=";
            Assert.Contains("href=\"IssueStatus.aspx?issueid=1\"", desk.Open(issues));
            Assert.Contains("The transport failed to connect to the server.", desk.Open(status));
            // Resending with no server listening makes the status page name the address the send
            // failed for.
            Post(status, "QueryDataGrid1$ctl01$btnResend", "Resend");
            Assert.Contains("Failed to send the newsletter to john.smith@example.com", desk.Open(status));

            // A fresh folder per run, named with a Guid in its 32-digit N format, keeps mails of
            // earlier runs out of the check below.
            string mails = Path.Combine(Path.GetTempPath(), "newsletter-mails-" + Guid.NewGuid().ToString("N"));
            Process sink = WebApplication.StartSmtpSink(mails);
            try
            {
                Post(status, "QueryDataGrid1$ctl01$btnResend", "Resend");
                Assert.DoesNotContain("john.smith@example.com", desk.Open(status));
                Assert.DoesNotContain("href=\"IssueStatus.aspx?issueid=1\"", desk.Open(issues));
                // The sink writes each received mail as a file under the new subfolder. If no mail
                // arrived, the file array is empty, the indexing throws and the test fails.
                Assert.Contains("To: john.smith@example.com", File.ReadAllText(Directory.GetFiles(Path.Combine(mails, "new"))[0]));
            }
            finally
            {
                // Killed in finally so the sink process does not outlive a failing assertion.
                sink.Kill();
            }
        }

        /// <summary>
        /// Opens the page through Desk.Open, which checks its status, then builds the postback from
        /// that fresh copy and the given name and value pairs. It returns the answer of the post
        /// unchecked, so callers assert on its content or reopen the page.
        /// </summary>
        string Post(string url, params string[] fields)
        {
            return desk.App.Request(url, WebApplication.PostBack(desk.Open(url), fields));
        }

        [Fact]
        public void NewSubscriberIsListedAndDeleted()
        {
            const string list = "cmsdesk/tools/Newsletters/SubscriberList.aspx";
            // The success message comes back in the answer of the post itself.
            Assert.Contains("id=\"lblInfo\">The subscriber was created.", Post("cmsdesk/tools/Newsletters/EditSubscriber.aspx", "txtEmail", "anna@example.com", "txtFullName", "Anna Lee", "btnOK", "OK"));

            string page = desk.Open(list);
            // The grid names its controls by row position, so the delete button is found on the
            // line that shows the new address rather than at a fixed index.
            string row = Regex.Match(page, "name=\"(QueryDataGrid1\\$ctl\\d+\\$btnDelete)\"[^\n]*anna@example.com").Groups[1].Value;
            // An image button is clicked by posting its name with .x and .y click coordinates,
            // here 1 and 1. Every delete and complete button below is posted the same way.
            desk.App.Request(list, WebApplication.PostBack(page, row + ".x", "1", row + ".y", "1"));
            Assert.DoesNotContain("anna@example.com", desk.Open(list));
        }

        [Fact]
        public void SubscriberWithAnEmailInUseIsRefused()
        {
            // The sample subscriber already uses this address, so the form answers with a message
            // containing the word already instead of creating a second subscriber.
            Assert.Contains("already", Post("cmsdesk/tools/Newsletters/EditSubscriber.aspx", "txtEmail", "john.smith@example.com", "btnOK", "OK"));
        }

        [Fact]
        public void SubscriptionIsRemovedAndAddedAgain()
        {
            const string newsletters = "cmsdesk/tools/Newsletters/EditNewsletters.aspx?subscriberid=1";
            // Removes the subscription in the ctl01 row of subscriber 1, which must be Mobile
            // Store news for the check below to pass. The test then adds it back, so the theory
            // rows still find it.
            Post(newsletters, "QueryDataGrid1$ctl01$btnDelete.x", "1", "QueryDataGrid1$ctl01$btnDelete.y", "1");
            Assert.DoesNotContain("<td>Mobile Store news</td>", desk.Open(newsletters));

            const string add = "cmsdesk/tools/Newsletters/AddNewsletter.aspx?subscriberid=1";
            // The search answer carries the matching newsletters in lstItems. The next post, built
            // from that answer, selects the item with value 1 and confirms, and the dialog answers
            // with its closing script.
            string found = Post(add, "txtSearch", "Mobile", "btnSearch", "Search");
            Assert.Contains("CloseAndRefresh();", desk.App.Request(add, WebApplication.PostBack(found, "lstItems", "1", "btnOK", "OK")));
            Assert.Contains("<td>Mobile Store news</td>", desk.Open(newsletters));
        }

        [Fact]
        public void NewCountryIsListed()
        {
            // The checkbox is sent as on, as a browser sends a checked box, and the list shows it
            // as Yes in the column after the name.
            Post("cmsdesk/tools/Ecommerce/Configuration/EditCountry.aspx", "DataForm1$ctl00$CountryName", "Austria", "DataForm1$ctl00$CountryIsEuMember", "on", "DataForm1$ctl00$btnOK", "OK");
            Assert.Contains("<td>Austria</td><td>Yes</td>", desk.Open("cmsdesk/tools/Ecommerce/Configuration/CountryList.aspx"));
        }

        [Fact]
        public void CountryWithStatesIsNotDeleted()
        {
            const string list = "cmsdesk/tools/Ecommerce/Configuration/CountryList.aspx";
            string page = desk.Open(list);
            // United States has states in the sample data, Texas among them, so its delete is
            // refused: the answer carries an alert script and the row stays listed.
            string row = Regex.Match(page, "name=\"(QueryDataGrid1\\$ctl\\d+\\$btnDelete)\"[^\n]*<td>United States</td>").Groups[1].Value;
            Assert.Contains("alert('", desk.App.Request(list, WebApplication.PostBack(page, row + ".x", "1", row + ".y", "1")));
            Assert.Contains("<td>United States</td>", desk.Open(list));
        }

        [Fact]
        public void NewStateIsListedWithItsCountry()
        {
            // countryID 1 is United States, as the theory's EditCountry row shows, so the new
            // state is listed beside that country.
            Post("cmsdesk/tools/Ecommerce/Configuration/EditState.aspx?countryID=1", "DataForm1$ctl00$StateName", "Ohio", "DataForm1$ctl00$btnOK", "OK");
            Assert.Contains("<td>Ohio</td><td>United States</td>", desk.Open("cmsdesk/tools/Ecommerce/Configuration/StateList.aspx"));
        }

        [Fact]
        public void NewOrderStatusIsListed()
        {
            // With the closed box checked, the row reads Yes then No in its two flag columns, the
            // reverse of the sample status New.
            Post("cmsdesk/tools/Ecommerce/Configuration/EditOrderStatus.aspx", "DataForm1$ctl00$StatusOrderCodeName", "returned", "DataForm1$ctl00$StatusOrderDisplayName", "Returned", "DataForm1$ctl00$StatusOrderIsClosed", "on", "DataForm1$ctl00$btnOK", "OK");
            Assert.Contains("<td>Returned</td><td>returned</td><td>Yes</td><td>No</td>", desk.Open("cmsdesk/tools/Ecommerce/Configuration/OrderStatusList.aspx"));
        }

        [Fact]
        public void CustomerIsSaved()
        {
            Post("cmsdesk/tools/Ecommerce/Customers/EditCustomer.aspx?id=1", "DataForm1$ctl00$CustomerCompany", "Smith Phones", "DataForm1$ctl00$btnOK", "OK");
            Assert.Contains("<td>Smith Phones</td>", desk.Open("cmsdesk/tools/Ecommerce/Customers/CustomerList.aspx"));
        }

        [Fact]
        public void OrderStatusAndAddressAreSaved()
        {
            const string order = "cmsdesk/tools/Ecommerce/Orders/EditOrder.aspx?id=1";
            // Status value 2 is the one the list then shows as Shipped; it is saved by its own
            // button before the address form is posted.
            Post(order, "drpStatus", "2", "btnStatus", "Update status");
            Assert.Contains("<td>Shipped</td>", desk.Open("cmsdesk/tools/Ecommerce/Orders/OrderList.aspx"));

            // Only the invoice city changes. The shipping city must stay Los Angeles, which shows
            // that the two address controls are saved separately.
            Assert.Contains("The changes were saved.", Post(order, "ucInvoiceAddress$txtCity", "San Diego", "btnOK", "OK"));
            string page = desk.Open(order);
            Assert.Contains("value=\"San Diego\" name=\"ucInvoiceAddress$txtCity\"", page);
            Assert.Contains("value=\"Los Angeles\" name=\"ucShippingAddress$txtCity\"", page);
        }

        [Fact]
        public void OrderIsCompletedFromTheList()
        {
            // The complete image button of the ctl01 row is posted with click coordinates like the
            // delete buttons, and the list then shows the Completed status.
            Post("cmsdesk/tools/Ecommerce/Orders/OrderList.aspx", "QueryDataGrid1$ctl01$btnComplete.x", "1", "QueryDataGrid1$ctl01$btnComplete.y", "1");
            Assert.Contains("<td>Completed</td>", desk.Open("cmsdesk/tools/Ecommerce/Orders/OrderList.aspx"));
        }

        [Fact]
        public void OnlyAnEmptyForumGroupIsDeleted()
        {
            const string groups = "cmsdesk/tools/Forums/ForumGroupList.aspx";
            const string delete = "ForumGroupList1$ForumGroups1$CMSForumsForumGroupList$ctl00$btnForumGroupDelete";
            // The group in the ctl00 row is not empty, so its delete is refused and the answer
            // carries a forumgroupserrormsg parameter.
            Assert.Contains("forumgroupserrormsg=", Post(groups, delete + ".x", "1", delete + ".y", "1"));

            Post("cmsdesk/tools/Forums/ForumGroupEdit.aspx", "txtForumGroupDisplayName", "Temporary", "txtForumGroupCodeName", "Temporary", "btnOK", "OK");
            string page = desk.Open(groups);
            // Singleline lets .*? cross lines, and its laziness takes the nearest delete button
            // after the bold Temporary name, so the new group is deleted wherever it is listed.
            string button = Regex.Match(page, "<b>Temporary</b>.*?name=\"([^\"]*btnForumGroupDelete)\"", RegexOptions.Singleline).Groups[1].Value;
            desk.App.Request(groups, WebApplication.PostBack(page, button + ".x", "1", button + ".y", "1"));
            page = desk.Open(groups);
            Assert.DoesNotContain("<b>Temporary</b>", page);
            // The sample group Mobile Store must still be listed after the empty group is deleted.
            Assert.Contains("<b>Mobile Store</b>", page);
        }

        [Fact]
        public void NewForumGroupAndForumAreListed()
        {
            Post("cmsdesk/tools/Forums/ForumGroupEdit.aspx", "txtForumGroupDisplayName", "Accessories", "txtForumGroupCodeName", "Accessories", "btnOK", "OK");
            string groups = desk.Open("cmsdesk/tools/Forums/ForumGroupList.aspx");
            Assert.Contains("<b>Accessories</b>", groups);

            // Only the second alternative fills group 2: the number in the first link after the
            // bold Accessories name, which becomes the parent of the first forum.
            string groupId = Regex.Match(groups, "ForumGroupEdit.aspx\\?forumgroupid=(\\d+)\"[^\n]*\\n[^\n]*\\n[^\n]*\\n[^\n]*Accessories|<b>Accessories</b>\\s*<a[^>]*forumgroupid=(\\d+)").Groups[2].Value;
            Post("cmsdesk/tools/Forums/ForumEdit.aspx?forumgroupid=" + groupId, "txtForumDisplayName", "Chargers", "txtForumCodeName", "Chargers", "cbForumOpen", "on", "btnOK", "OK");
            // The second forum names its parent by code name instead of by id, so both ways of
            // choosing the group are covered.
            Post("cmsdesk/tools/Forums/ForumEdit.aspx?forumgroupcodename=Accessories", "txtForumDisplayName", "Cases", "txtForumCodeName", "Cases", "cbForumOpen", "on", "btnOK", "OK");
            string forums = desk.Open("cmsdesk/tools/Forums/ForumGroupList.aspx");
            Assert.Contains(">Chargers</a>", forums);
            Assert.Contains(">Cases</a>", forums);
        }

        [Fact]
        public void ForumGroupAndForumWithoutNamesTakeTheNormalisedOnes()
        {
            // With both names empty, the group gets the default New forum group. An empty display
            // name with a code name shows the code name. An empty forum under group 1 gets New
            // forum. No group may be listed with an empty bold name.
            Post("cmsdesk/tools/Forums/ForumGroupEdit.aspx", "txtForumGroupDisplayName", "", "txtForumGroupCodeName", "", "btnOK", "OK");
            Post("cmsdesk/tools/Forums/ForumGroupEdit.aspx", "txtForumGroupDisplayName", "", "txtForumGroupCodeName", "Tablets", "btnOK", "OK");
            Post("cmsdesk/tools/Forums/ForumEdit.aspx?forumgroupid=1", "txtForumDisplayName", "", "txtForumCodeName", "", "btnOK", "OK");

            string groups = desk.Open("cmsdesk/tools/Forums/ForumGroupList.aspx");
            Assert.Contains("<b>New forum group</b>", groups);
            Assert.Contains("<b>Tablets</b>", groups);
            Assert.Contains(">New forum</a>", groups);
            Assert.DoesNotContain("<b></b>", groups);
        }

        [Fact]
        public void PostWithAnUnapprovedReplyIsNotDeleted()
        {
            const string posts = "cmsdesk/tools/Forums/ForumGroupList.aspx?forumid=1";
            string page = desk.Open(posts);
            // The sample post has an unapproved reply, listed on the moderated posts page, so
            // deleting it is refused and its subject stays on the forum page.
            string button = Regex.Match(page, "Battery life of the 6680</b>.*?name=\"([^\"]*btnForumPostDelete)\"", RegexOptions.Singleline).Groups[1].Value;
            desk.App.Request(posts, WebApplication.PostBack(page, button + ".x", "1", button + ".y", "1"));
            Assert.Contains("Battery life of the 6680", desk.Open(posts));
        }

        [Fact]
        public void PostToAModeratedForumShowsAfterApproval()
        {
            const string posts = "cmsdesk/tools/Forums/ForumGroupList.aspx?forumid=1";
            // Firing the add button's postback returns the new post form, and the post below is
            // built from that answer so that the form's fields exist.
            string form = Post(posts, "__EVENTTARGET", "ForumGroupList1$ForumPosts1$btnForumPostAdd");
            desk.App.Request(posts, WebApplication.PostBack(form, "ForumGroupList1$ForumPosts1$CMSForumPostForm$txtSubject", "Headset pairing", "ForumGroupList1$ForumPosts1$CMSForumPostForm$txtMessage", "How do I pair it?", "ForumGroupList1$ForumPosts1$CMSForumPostForm$btnOK", "OK"));
            // Forum 1 moderates its posts, so the new post stays hidden until it is approved.
            Assert.DoesNotContain("Headset pairing", desk.Open(posts));

            string moderated = desk.Open("cmsdesk/tools/Forums/ForumModeratedPosts.aspx");
            // The name of the approve checkbox on the row whose subject follows on the same or the
            // next line gives the row prefix. $chkApprove is appended again when posting.
            string row = Regex.Match(moderated, "name=\"(DataGrid1\\$ctl\\d+)\\$chkApprove\"[^\n]*\\n?[^\n]*Headset pairing").Groups[1].Value;
            desk.App.Request("cmsdesk/tools/Forums/ForumModeratedPosts.aspx", WebApplication.PostBack(moderated, row + "$chkApprove", "on", "btnSave", "Save"));
            Assert.Contains("Headset pairing", desk.Open(posts));
        }
    }
}
