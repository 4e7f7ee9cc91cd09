/*
 * Drives the administration and form-builder pages through one shared Desk fixture. Open fetches a
 * page, and posts are built by PostBack from a page opened just before, so each post replays that
 * page's form with the given fields. The theory checks that each page opens and shows a known
 * fragment. The facts change users, roles, permissions, form entries, form fields and the event
 * log, then read the effect back on other pages. Because the Desk instance is shared by every test
 * in the class, changes made by one test stay visible to the others.
 */
using System.Text.RegularExpressions;
using Kentico.TestHost;
using Xunit;

namespace Kentico.CMSDesk.Tests
{
    public class AdministrationTests : IClassFixture<Desk>
    {
        /// <summary>
        /// These prefixes are joined with page names to form request paths relative to the
        /// application.
        /// </summary>
        const string Admin = "cmsdesk/administration/";
        const string Forms = "cmsdesk/tools/BizForms/";
        readonly Desk desk;

        public AdministrationTests(Desk desk)
        {
            this.desk = desk;
        }

        /// <summary>
        /// Each case opens the URL and expects the fragment. ExportData is listed twice, to check
        /// both the file-name header and the table content of the same answer.
        /// </summary>
        [Theory]
        [InlineData(Admin + "administrationframeset.aspx", "src=\"administration_menu.aspx\"")]
        [InlineData(Admin + "administration_menu.aspx", "NewItem();")]
        [InlineData(Admin + "administration_tree.aspx", "<span id=\"sub_/\"> Loading... </span>")]
        [InlineData(Admin + "AdministrationTreeData.aspx?nodeid=/&action=expandnode", "SelectNode(\\'/eventlog\\')")]
        [InlineData(Admin + "UserList.aspx", "EditUserRoles.aspx?userid=1")]
        [InlineData(Admin + "EditUser.aspx?id=1", "value=\"administrator@localhost\"")]
        [InlineData(Admin + "EditUser.aspx", "id=\"txtUserName\"")]
        [InlineData(Admin + "EditUserRoles.aspx?userid=1", "<td>Administrators</td>")]
        [InlineData(Admin + "AddRole.aspx?userid=1", "id=\"btnSearch\"")]
        [InlineData(Admin + "RoleList.aspx", "EditRoleUsers.aspx?id=2")]
        [InlineData(Admin + "EditRole.aspx?id=2", "value=\"Editors\"")]
        [InlineData(Admin + "EditRoleUsers.aspx?id=1", "<td>administrator</td>")]
        [InlineData(Admin + "AddUser.aspx?roleid=2", "id=\"btnSearch\"")]
        [InlineData(Admin + "permissionsframeset.aspx", "src=\"permissionsmenu.aspx?")]
        [InlineData(Admin + "permissionsmenu.aspx", "value=\"r2\">Administration</option>")]
        [InlineData(Admin + "permissionmatrix.aspx?id=r2", "PermissionMatrixTable")]
        [InlineData(Admin + "eventloglist.aspx", "id=\"BasicDataGrid1\"")]
        [InlineData("cmsdesk/content/DocumentPermissions.aspx?idpath=/7", "AddOperator(&#39;/7&#39;)")]
        [InlineData("cmsdesk/content/DocumentPermissionsAddOperator.aspx?idpath=/7", "id=\"btnSearch\"")]
        [InlineData(Forms + "BizFormList.aspx", "<a href=\"ViewBizFormData.aspx?id=1\">")]
        [InlineData(Forms + "EditBizForm.aspx?id=1", "EditField(1, 'Email')")]
        [InlineData(Forms + "EditBizForm.aspx", "id=\"txtFormTableName\"")]
        [InlineData(Forms + "EditBizFormField.aspx?id=1&field=Email", "value=\"E-mail\"")]
        [InlineData(Forms + "BizFormFields.aspx?id=1", "First name")]
        [InlineData(Forms + "ViewBizFormData.aspx?id=1", "EditBizFormEntry.aspx?formid=1&id=1")]
        [InlineData(Forms + "ViewBizFormEntry.aspx?formid=1&id=1", "Record of the form Contact us")]
        [InlineData(Forms + "EditBizFormEntry.aspx?formid=1&id=1", "Record of the form ContactUs")]
        [InlineData(Forms + "ExportData.aspx?id=1", "filename=ContactUs_data.xls")]
        [InlineData(Forms + "ExportData.aspx?id=1", "<table")]
        [InlineData(Forms + "TestBizForm.aspx?id=1", "Bizform1$ctl00$Email")]
        [InlineData(Forms + "fck_InsertBizForms.aspx", "ContactUs")]
        public void PageOpens(string url, string content)
        {
            Assert.Contains(content, desk.Open(url));
        }

        /// <summary>
        /// The page is opened first, so the post is built from its current form. The field names
        /// and values are given alternately, and the returned text is the server's answer to the
        /// post.
        /// </summary>
        string Post(string url, params string[] fields)
        {
            return desk.App.Request(url, WebApplication.PostBack(desk.Open(url), fields));
        }

        /// <summary>
        /// Searches with the pop-up's Search button, then posts the choice with OK.
        /// </summary>
        string SearchAndChoose(string url, string search, string choice)
        {
            // The search post returns the pop-up with the matching items listed. OK is then posted
            // from that answer, so the list holds the chosen value when it is submitted.
            string found = Post(url, "txtSearch", search, "btnSearch", "Search");
            return desk.App.Request(url, WebApplication.PostBack(found, "lstItems", choice, "btnOK", "OK"));
        }

        [Fact]
        public void NewUserIsSavedAndListed()
        {
            // The answer is not checked here. The user list and the event log are read afterwards
            // instead.
            Post(Admin + "EditUser.aspx", "txtUserName", "jsmith", "txtFullName", "John Smith", "txtEmail", "jsmith@localhost", "btnOK", "OK");

            Assert.Contains("<td>jsmith</td><td>John Smith</td>", desk.Open(Admin + "UserList.aspx"));
            // Creating a user is expected to add a CREATEUSER entry to the event log.
            Assert.Contains("CREATEUSER", desk.Open(Admin + "eventloglist.aspx"));
        }

        [Fact]
        public void ExistingUserNameIsRefused()
        {
            // The name administrator already belongs to user 1, as the pages in the theory show,
            // so saving must be refused.
            string page = Post(Admin + "EditUser.aspx", "txtUserName", "administrator", "txtFullName", "Other", "txtEmail", "other@localhost", "btnOK", "OK");

            // The pattern requires at least one text character inside the error label, so an empty
            // label fails.
            Assert.Matches("id=\"lblError\"[^>]*>[^<]+", page);
        }

        [Fact]
        public void RolesAndUsersAreJoinedFromBothSides()
        {
            Post(Admin + "EditRole.aspx", "txtRoleName", "Writers", "txtRoleDisplayName", "Writers", "btnOK", "OK");
            // The server assigns role ids on insert, so the new role's id is read from the Users
            // link in the row whose next cell is the role's display name.
            string roleId = Regex.Match(desk.Open(Admin + "RoleList.aspx"), "EditRoleUsers.aspx\\?id=(\\d+)\"[^>]*>Users</a></td><td>Writers<").Groups[1].Value;

            // Searching for admin lists the administrator, whose item value is 1. Choosing it adds
            // the user to the new role, and the pop-up answers with a close-and-refresh script.
            Assert.Contains("CloseAndRefresh();", SearchAndChoose(Admin + "AddUser.aspx?roleid=" + roleId, "admin", "1"));
            Assert.Contains("<td>administrator</td>", desk.Open(Admin + "EditRoleUsers.aspx?id=" + roleId));
            Assert.Contains("<td>Writers</td>", desk.Open(Admin + "EditUserRoles.aspx?userid=1"));

            // This is the other direction of the join: role 2 (Editors) is added from the user's
            // side.
            Assert.Contains("CloseAndRefresh();", SearchAndChoose(Admin + "AddRole.aspx?userid=1", "Edit", "2"));
            Assert.Contains("<td>Editors</td>", desk.Open(Admin + "EditUserRoles.aspx?userid=1"));
        }

        [Fact]
        public void PermissionMatrixAllowsAndDenies()
        {
            // Matrix actions need the token that the page itself renders. It is taken from a first
            // opening and appended to the URL used for every action.
            string matrix = Admin + "permissionmatrix.aspx?id=r2&token=" + Regex.Match(desk.Open(Admin + "permissionmatrix.aspx?id=r2"), "token=(\\w+)").Groups[1].Value;
            // action=1 allows permission 12 for role 2. The cell's next toggle call then carries
            // 0, and after action=0 it carries 1.
            string allowed = desk.Open(matrix + "&action=1&RoleID=2&PermissionID=12");
            Assert.Contains("setPerm('2', '12', '0')", allowed);

            string denied = desk.Open(matrix + "&action=0&RoleID=2&PermissionID=12");
            Assert.Contains("setPerm('2', '12', '1')", denied);

            // Choosing resource r2 and Show answers with a script that moves the browser to that
            // resource's matrix.
            Assert.Contains("location.href='permissionmatrix.aspx?id=r2'", Post(Admin + "permissionsmenu.aspx", "drpResource", "r2", "btnShow", "Show"));
        }

        [Fact]
        public void OperatorIsAddedToTheDocumentPermissions()
        {
            // Adds operator R2, shown below as Editors, to the permissions of document /7.
            Assert.Contains("CloseAndRefresh();", SearchAndChoose("cmsdesk/content/DocumentPermissionsAddOperator.aspx?idpath=/7", "Edit", "R2"));

            const string page = "cmsdesk/content/DocumentPermissions.aspx?idpath=/7";
            // Posting only the list selection reloads the page with that operator's settings.
            string editors = Post(page, "lstOperators", "R2");
            Assert.Contains("value=\"R2\">Editors</option>", editors);

            // The save is posted from the page that already shows R2 selected. Selecting R2 again
            // must then render the deny box checked.
            desk.App.Request(page, WebApplication.PostBack(editors, "lstOperators", "R2", "chkReadDeny", "on", "btnOK", "OK"));
            Assert.Contains("name=\"chkReadDeny\" checked=\"checked\"", Post(page, "lstOperators", "R2"));
        }

        [Fact]
        public void FormEntryIsEditedAndAdded()
        {
            // Fields of the business form are posted under the Bizform1$ctl00$ prefix. The first
            // post edits entry 1 and the second adds a new entry through the test page.
            Post(Forms + "EditBizFormEntry.aspx?formid=1&id=1", "Bizform1$ctl00$FirstName", "Janet", "Bizform1$ctl00$Email", "janet@localhost", "Bizform1$ctl00$Message", "Call me.", "Bizform1$ctl00$btnOK", "OK");
            Post(Forms + "TestBizForm.aspx?id=1", "Bizform1$ctl00$FirstName", "Max", "Bizform1$ctl00$Email", "max@localhost", "Bizform1$ctl00$Message", "Hello", "Bizform1$ctl00$btnOK", "OK");

            string data = desk.Open(Forms + "ViewBizFormData.aspx?id=1");
            Assert.Contains("<td>Janet</td><td>janet@localhost</td>", data);
            Assert.Contains("<td>Max</td><td>max@localhost</td>", data);

            // Delete is an image button. Its name is taken from the row whose data starts with the
            // added entry. It is then posted as name.x and name.y click coordinates, which is how
            // a browser submits an image button.
            string button = Regex.Match(data, "name=\"([^\"]*btnDelete)\"[^>]*/> <a href=\"EditBizFormEntry[^>]*>Edit</a> <a [^>]*>View</a></td><td>Max<").Groups[1].Value;
            desk.App.Request(Forms + "ViewBizFormData.aspx?id=1", WebApplication.PostBack(data, button + ".x", "1", button + ".y", "1"));
            Assert.DoesNotContain("<td>Max</td>", desk.Open(Forms + "ViewBizFormData.aspx?id=1"));
        }

        [Fact]
        public void FormFieldWhoseColumnCannotBeAddedIsRefused()
        {
            // The form already has a field Email, as the theory's EditField(1, 'Email') shows.
            // This one differs only in letter case, and the page reports that the column could not
            // be added.
            string page = Post(Forms + "EditBizFormField.aspx?id=1", "txtFieldDisplayName", "Mail", "txtFieldName", "email", "drpFieldType", "1", "txtMaxLength", "20", "chkAllowEmpty", "on", "btnOK", "OK");

            Assert.Contains("The column could not be added to the form's table:", page);
            Assert.DoesNotContain("EditField(1, 'email')", desk.Open(Forms + "EditBizForm.aspx?id=1"));
        }

        [Fact]
        public void FormPropertiesAreSaved()
        {
            string page = Post(Forms + "EditBizForm.aspx?id=1", "txtFormDisplayName", "Contact us", "radFormAction1", "radFormAction1", "txtFormDisplayText", "We will call you.", "btnOK", "OK");

            // A non-empty info label is the sign that the save succeeded, and the display text is
            // then read back from a fresh opening.
            Assert.Matches("id=\"lblInfo\"[^>]*>[^<]+", page);
            Assert.Contains("We will call you.", desk.Open(Forms + "EditBizForm.aspx?id=1"));
        }

        [Fact]
        public void EventLogIsFilteredAndCleared()
        {
            // A role is inserted first, so at least one INSERTROLE entry exists whatever ran
            // before.
            Post(Admin + "EditRole.aspx", "txtRoleName", "Readers", "txtRoleDisplayName", "Readers", "btnOK", "OK");

            // Filtering by event code must keep INSERTROLE entries and drop user creations.
            string filtered = Post(Admin + "eventloglist.aspx", "txtEventCode", "INSERTROLE", "btnFilter", "Filter");
            Assert.Contains("<td>INSERTROLE</td>", filtered);
            Assert.DoesNotContain("<td>CREATEUSER</td>", filtered);

            // Clear empties the log, so the answer no longer lists the entry just shown.
            Assert.DoesNotContain("<td>INSERTROLE</td>", Post(Admin + "eventloglist.aspx", "btnClear", "Clear"));
        }

        [Fact]
        public void ReportFieldsChooseTheDataColumns()
        {
            // The first two field rows' boxes (ctl00 and ctl01) are posted as on. The Message box
            // is not posted at all.
            Post(Forms + "BizFormFields.aspx?id=1", "ctl00$chkField", "on", "ctl01$chkField", "on", "btnOK", "OK");

            string data = desk.Open(Forms + "ViewBizFormData.aspx?id=1");
            // The data view shows column headers only for the chosen fields, in field order.
            Assert.Contains("<td>First name</td><td>E-mail</td>", data);
            Assert.DoesNotContain("<td>Message</td>", data);
        }
    }
}
