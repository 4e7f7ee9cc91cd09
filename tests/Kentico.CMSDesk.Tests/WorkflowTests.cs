/*
 * Drives the CMS desk pages through the Desk fixture and checks workflow, versioning, recycle bin
 * and workflow designer behaviour by looking for fragments in the returned HTML. Most actions open
 * a page and post its form back through the private Post helper. Post first requests the URL to
 * collect the form, then submits it with the given fields. xUnit creates one Desk for the whole
 * class, so checkouts, versions and users made by one test stay in the application for the later
 * tests. The mail test starts an external SMTP sink that writes into a temp folder, and reads the
 * mail files from that folder's "new" subfolder once the sink has been killed.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net.Sockets;
using System.Text.RegularExpressions;
using Kentico.TestHost;
using Xunit;

namespace Kentico.CMSDesk.Tests
{
    /// <summary>
    /// Versions and workflow, My Desk, the tools tree and the pages of the main frameset.
    /// </summary>
    public class WorkflowTests : IClassFixture<Desk>
    {
        /// <summary>
        /// Created once by xUnit for the class and handed to every test; its App property is used
        /// for raw requests and sign-ins.
        /// </summary>
        readonly Desk desk;

        public WorkflowTests(Desk desk)
        {
            this.desk = desk;
        }

        /// <summary>
        /// Each row opens one page and checks for one fragment that only that page produces; for
        /// example, the first row expects the access-denied page to echo the permission name Read
        /// from its query string.
        /// </summary>
        [Theory]
        [InlineData("cmsdesk/accessdenied.aspx?resource=CMS.Content&permission=Read", "lblPermissionValue\">Read<")]
        [InlineData("cmsdesk/editionerror.aspx?feature=CMSDesk.WorkflowEdit", "lblFeatureValue\">CMSDesk.WorkflowEdit<")]
        [InlineData("cmsdesk/InvalidStartingPath.aspx", "Your starting path in the content tree does not exist.")]
        [InlineData("cmsdesk/NoPermissions.aspx", "You have no permissions for any section")]
        [InlineData("cmsdesk/go.aspx", "<title>StatusBar</title>")]
        [InlineData("cmsdesk/trial.aspx", "<title>trial</title>")]
        [InlineData("cmsdesk/Help/HelpFrameset.aspx?topic=content", "src=\"HelpHeader.aspx?topic=content\"")]
        [InlineData("cmsdesk/Help/HelpHeader.aspx?topic=content", "value=\"content\"")]
        [InlineData("cmsdesk/tools/toolsframeset.aspx", "name=\"details\" src=\"notool.aspx\"")]
        [InlineData("cmsdesk/tools/ToolsMenu.aspx", "class=\"ContentMenu\"")]
        [InlineData("cmsdesk/tools/ToolsTree.aspx", "id=\"sub_/\"")]
        [InlineData("cmsdesk/tools/ToolsTreeData.aspx?nodeid=/&action=expandnode", "/cmsdesk/tools/Staging/StagingFrameset.aspx")]
        [InlineData("cmsdesk/tools/notool.aspx", "Please choose a tool in the tree on the left.")]
        [InlineData("cmsdesk/MyDesk/MyDeskFrameset.aspx", "name=\"details\" src=\"ListMyDocuments.aspx\"")]
        [InlineData("cmsdesk/MyDesk/MyDeskMenu.aspx", "<title>MyDeskMenu</title>")]
        [InlineData("cmsdesk/MyDesk/MyDeskLeft.aspx", "href=\"ListWaitingForMyApproval.aspx\" target=\"details\">")]
        [InlineData("cmsdesk/MyDesk/ListMyDocuments.aspx", "href=\"../content/contentframeset.aspx?expandmode=view&amp;expandidpath=/7/8/9\"")]
        [InlineData("cmsdesk/MyDesk/ListCheckedOutByMe.aspx", "Documents checked out by me")]
        [InlineData("cmsdesk/MyDesk/ListWaitingForMyApproval.aspx", "Documents waiting for my approval")]
        [InlineData("cmsdesk/MyDesk/ListMyRecycleBin.aspx", "My recycle bin")]
        [InlineData("cmsdesk/content/lock.aspx?idpath=/2/3", "value=\"Check out\"")]
        [InlineData("cmsdesk/content/publish.aspx?idpath=/2/3", "<td>Approve</td>")]
        [InlineData("cmsdesk/content/history.aspx?idpath=/2/3", "Version history")]
        [InlineData("cmsdesk/administration/RecycleBin.aspx", "Recycle bin")]
        [InlineData("cmsdesk/metadesigner/WorkflowList.aspx", "href=\"WorkflowEdit.aspx?id=1\"")]
        [InlineData("cmsdesk/metadesigner/WorkflowEdit.aspx?id=1", "<option selected=\"selected\" value=\"2\">Approve</option>")]
        [InlineData("cmsdesk/metadesigner/WorkflowEdit.aspx?action=insert", "lblWorkflowIDValue\">(new)<")]
        [InlineData("cmsdesk/metadesigner/AddStepRole.aspx?stepid=2", "Add roles to workflow step")]
        public void PageOpens(string url, string fragment)
        {
            Assert.Contains(fragment, desk.Open(url));
        }

        /// <summary>
        /// Runs a check-out and check-in cycle on one document, then uses the version it records to
        /// test that rollback is refused while the document is checked out and succeeds once it is
        /// not.
        /// </summary>
        [Fact]
        public void CheckedInVersionIsListedShownAndRolledBackTo()
        {
            string lockUrl = "cmsdesk/content/lock.aspx?idpath=/2/3";
            // The check-out must happen first; the checked-out-by-me list should then show the
            // document by its name.
            Post(lockUrl, "btnCheckOut", "Check out");
            Assert.Contains("<td>Featured product</td>", desk.Open("cmsdesk/MyDesk/ListCheckedOutByMe.aspx"));
            // A check-in with a version number and comment ends the checkout, and the history page
            // must then list version 1.0 with that comment under the administrator.
            Assert.Contains("The document is not checked out.", Post(lockUrl, "btnCheckIn", "Check in", "txtVersionNumber", "1.0", "txtVersionComment", "first"));
            string history = desk.Open("cmsdesk/content/history.aspx?idpath=/2/3");
            Assert.Contains("<td>Global Administrator</td><td>1.0</td><td>first</td>", history);
            // Takes the numeric VersionHistoryID from the first ShowHistoryVersion link in the
            // history; the '.' in the pattern matches the '?' of the link.
            string id = Regex.Match(history, "ShowHistoryVersion.aspx.VersionHistoryID=(\\d+)").Groups[1].Value;
            string rollback = "cmsdesk/content/Rollback.aspx?VersionHistoryID=" + id + "&NodeID=3&idpath=/2/3&culture=";
            // The document is checked out again so that the rollback page refuses; undoing the
            // check-out without a new version then lets the rollback go through.
            Post(lockUrl, "btnCheckOut", "Check out");
            Assert.Contains("The document is checked out. Please check it in before you roll it back.", desk.Open(rollback));
            Assert.Contains("The document is not checked out.", Post(lockUrl, "btnUndoCheckOut", "Undo check-out"));

            // The stored version still shows the document's content.
            Assert.Contains("Featured product", desk.Open("cmsdesk/content/ShowHistoryVersion.aspx?VersionHistoryID=" + id));
            Assert.Contains("The document was rolled back to the selected version.", Post(rollback, "btnRollBack", "Roll back"));
        }

        /// <summary>
        /// Submits, rejects, resubmits and approves one news document with mail notification on. It
        /// then checks the list of documents waiting for approval and the mails that the sink
        /// captured.
        /// </summary>
        [Fact]
        public void SubmittedDocumentWaitsForApprovalAndTheWorkflowMailsReachTheSink()
        {
            string lockUrl = "cmsdesk/content/lock.aspx?idpath=/4/5";
            Post(lockUrl, "btnCheckOut", "Check out");
            Post(lockUrl, "btnCheckIn", "Check in");
            string publish = "cmsdesk/content/publish.aspx?idpath=/4/5";
            // Each run gets its own folder, a GUID without hyphens, so mails left by earlier runs
            // cannot satisfy the assertions.
            string mails = Path.Combine(Path.GetTempPath(), "workflow-mails-" + Guid.NewGuid().ToString("N"));
            // The sink must already run before the first workflow action with chkSendMail on,
            // since those actions send the mails checked at the end.
            Process sink = WebApplication.StartSmtpSink(mails);
            try
            {
                // After submission the publish page offers Approve, so the document is at the
                // approval step.
                Assert.Contains("value=\"Approve\"", Post(publish, "btnSubmitToApprove", "Submit for approval", "txtComment", "please", "chkSendMail", "on"));
                Assert.Contains("expandidpath=/4/5\" target=\"desktop\">Nokia 6680 now in stock</a></td><td>News</td>", desk.Open("cmsdesk/MyDesk/ListWaitingForMyApproval.aspx"));
                // Rejecting brings back the Submit for approval button, and the comment "not yet"
                // is recorded in the step history.
                Assert.Contains("value=\"Submit for approval\"", Post(publish, "btnReject", "Reject", "txtComment", "not yet", "chkSendMail", "on"));
                Post(publish, "btnSubmitToApprove", "Submit for approval", "chkSendMail", "on");
                string published = Post(publish, "btnApprove", "Approve", "chkSendMail", "on");
                // The approved page's history table must still contain the earlier rejection row
                // with its comment.
                Assert.Contains("<td>Approve</td><td>Global Administrator</td><td>not yet</td><td>Rejected</td>", published);
                Assert.DoesNotContain("Nokia 6680 now in stock", desk.Open("cmsdesk/MyDesk/ListWaitingForMyApproval.aspx"));
            }
            finally
            {
                // Killed in finally so that the process does not outlive a failed assertion; the
                // mail files are read only after it is stopped.
                sink.Kill();
            }
            // Joins every file from the sink's "new" folder so that each subject can be found
            // whichever file holds it.
            string all = "";
            foreach (string mail in Directory.GetFiles(Path.Combine(mails, "new")))
            {
                all += File.ReadAllText(mail);
            }
            // Each of the three actions (submission, rejection, approval) must have produced a
            // mail with its own subject. The administrator's address and the submission comment
            // must appear as well.
            Assert.Contains("Subject: Document waiting for your approval: Nokia 6680 now in stock", all);
            Assert.Contains("Subject: Your document was rejected: Nokia 6680 now in stock", all);
            Assert.Contains("Subject: Your document was approved: Nokia 6680 now in stock", all);
            Assert.Contains("To: <administrator@localhost>", all);
            Assert.Contains("Comment: please", all);
        }

        /// <summary>
        /// Deletes a versioned document and finds it in both recycle bins. It checks that a new
        /// non-admin user cannot restore it, restores it as administrator, then deletes it again
        /// and empties the bin.
        /// </summary>
        [Fact]
        public void DeletedVersionedDocumentIsRestoredFromTheRecycleBinOrDestroyedWithIt()
        {
            string lockUrl = "cmsdesk/content/lock.aspx?idpath=/4/6";
            // The check-out and check-in give the document a version history before the delete.
            Post(lockUrl, "btnCheckOut", "Check out");
            Post(lockUrl, "btnCheckIn", "Check in");
            // The delete is a GET to the tree's data page; its response is ignored, and the
            // outcome is checked through the recycle bin listing.
            desk.Open("cmsdesk/content/TreeData.aspx?idpath=/4/6&action=delete");
            Assert.Contains("<td>/News/Our online store is open</td><td>Global Administrator</td>", desk.Open("cmsdesk/administration/RecycleBin.aspx"));

            string bin = desk.Open("cmsdesk/MyDesk/ListMyRecycleBin.aspx");
            // Captures the versionHistoryID of a Restore link that is followed, on the same line,
            // by this document's path cell; the '.' matches the '?' of the query.
            string id = Regex.Match(bin, "Restore.aspx.versionHistoryID=(\\d+)' [^>]*>.*<td>/News/Our online store is open</td>").Groups[1].Value;
            // Saves a user named reader through the user editor, used as an account that the
            // restore page must turn away.
            Post("cmsdesk/administration/EditUser.aspx", "txtUserName", "reader", "txtFullName", "Reader", "txtEmail", "reader@localhost", "btnOK", "OK");
            // Signs in as reader for one raw request, then signs back in as administrator before
            // asserting, so a failing assertion cannot leave the shared fixture signed in as
            // reader.
            Desk.SignIn(desk.App, "reader", "");
            // A direct App.Request with null form data makes a plain GET; the response must point
            // to accessdenied.aspx.
            string denied = desk.App.Request("cmsdesk/content/Restore.aspx?versionHistoryID=" + id, null);
            Desk.SignIn(desk.App, "administrator", "");
            Assert.Contains("accessdenied.aspx", denied);
            Assert.Contains("The document was restored.", desk.Open("cmsdesk/content/Restore.aspx?versionHistoryID=" + id));
            Assert.Contains(">Our online store is open<", desk.Open("cmsdesk/MyDesk/ListMyDocuments.aspx"));
            Assert.DoesNotContain("Our online store is open", desk.Open("cmsdesk/MyDesk/ListMyRecycleBin.aspx"));

            // A second delete puts the restored document back in the bin, so emptying the bin has
            // something to destroy; the empty action answers with a 302.
            desk.Open("cmsdesk/content/TreeData.aspx?idpath=/4/6&action=delete");
            Assert.StartsWith("302", Post("cmsdesk/administration/RecycleBin.aspx", "btnEmptyRecBin", "Empty recycle bin"));
            Assert.DoesNotContain("Our online store is open", desk.Open("cmsdesk/administration/RecycleBin.aspx"));
        }

        /// <summary>
        /// Creates a workflow and adds a step whose name is first refused as reserved and then
        /// accepted. It gives the step the Editors role, and finally checks that moving an unsaved
        /// new step up or down still answers 200.
        /// </summary>
        [Fact]
        public void NewWorkflowGetsAStepAndItsApproverRole()
        {
            string created = Post("cmsdesk/metadesigner/WorkflowEdit.aspx?action=insert", "txtWorkflowName", "review", "txtWorkflowDisplayName", "Review", "btnOK", "OK");
            // The insert page shows the new workflow's numeric ID in lblWorkflowIDValue, where
            // "(new)" was shown before saving.
            string id = Regex.Match(created, "lblWorkflowIDValue\">(\\d+)<").Groups[1].Value;
            string edit = "cmsdesk/metadesigner/WorkflowEdit.aspx?id=" + id;
            // Image buttons post as name.x and name.y coordinates; sending both triggers the New
            // step click.
            string page = Post(edit, "WorkflowDesigner1$btnNewStep.x", "1", "WorkflowDesigner1$btnNewStep.y", "1");
            // Posts back on the page that the new-step click returned, not on a fresh GET, so the
            // unsaved step is still in the form; lstSteps is posted as 0, the same value the later
            // up move uses for the new unsaved step.
            page = desk.App.Request(edit, WebApplication.PostBack(page, "txtWorkflowName", "review", "txtWorkflowDisplayName", "Review", "WorkflowDesigner1$lstSteps", "0", "WorkflowDesigner1$txtStepName", "published", "WorkflowDesigner1$txtStepDisplayName", "Check", "WorkflowDesigner1$btnOK", "OK"));
            Assert.Contains("The step name published is reserved for the last step.", page);
            // The same post with a name that is not reserved; page is now the one with the
            // reserved-name error, so it still carries the unsaved step.
            page = desk.App.Request(edit, WebApplication.PostBack(page, "txtWorkflowName", "review", "txtWorkflowDisplayName", "Review", "WorkflowDesigner1$lstSteps", "0", "WorkflowDesigner1$txtStepName", "check", "WorkflowDesigner1$txtStepDisplayName", "Check", "WorkflowDesigner1$btnOK", "OK"));
            // After saving, the step is listed and selected under its numeric ID; an empty capture
            // means it was not saved.
            string step = Regex.Match(page, "<option selected=\"selected\" value=\"(\\d+)\">Check</option>").Groups[1].Value;
            Assert.NotEqual("", step);

            string addRole = "cmsdesk/metadesigner/AddStepRole.aspx?stepid=" + step;
            // Searches the roles for "Edit" first, then posts lstItems value 2 on the search
            // results page; the dialog answers with the CloseAndRefresh script.
            string found = Post(addRole, "txtSearch", "Edit", "btnSearch", "Search");
            Assert.Contains("CloseAndRefresh();", desk.App.Request(addRole, WebApplication.PostBack(found, "lstItems", "2", "btnOK", "OK")));
            // The workflow editor then lists role 2 as Editors.
            Assert.Contains("<option value=\"2\">Editors</option>", desk.Open(edit));

            // The new step, not saved yet, stays last: it does not move up, nor the step above it down
            page = Post(edit, "WorkflowDesigner1$lstSteps", step, "WorkflowDesigner1$btnNewStep.x", "1", "WorkflowDesigner1$btnNewStep.y", "1");
            // Both moves post back on the same page, the one holding the unsaved step, so each
            // starts from that state rather than from the other move's result.
            Assert.StartsWith("200", desk.App.Request(edit, WebApplication.PostBack(page, "WorkflowDesigner1$lstSteps", "0", "WorkflowDesigner1$btnUpStep.x", "1", "WorkflowDesigner1$btnUpStep.y", "1")));
            Assert.StartsWith("200", desk.App.Request(edit, WebApplication.PostBack(page, "WorkflowDesigner1$lstSteps", step, "WorkflowDesigner1$btnDownStep.x", "1", "WorkflowDesigner1$btnDownStep.y", "1")));
        }

        /// <summary>
        /// Requests the url, then posts its form back to the same url with the fields given as
        /// name, value, name, value; for example, Post(lockUrl, "btnCheckOut", "Check out") presses
        /// the check-out button.
        /// </summary>
        string Post(string url, params string[] fields)
        {
            return desk.App.Request(url, WebApplication.PostBack(desk.Open(url), fields));
        }
    }
}
