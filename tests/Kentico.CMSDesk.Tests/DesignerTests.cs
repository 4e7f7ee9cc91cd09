/*
 * Exercises the file manager, the content staging tools and the meta designer of a running desk
 * application through HTTP requests, reading state back from the HTML each page returns. Read-only
 * checks open a page and look for one fragment of its markup. The other tests post forms, pull
 * postback control names and ids out of the returned HTML with regular expressions, and then
 * reopen lists to confirm the change. Post and DeleteRow wrap the common fetch-then-post round
 * trip and the image-button deletion of a grid row. Tests that write into the application's files
 * or metadata folders restore or delete those files in finally blocks, since the Desk fixture and
 * its application are shared by every test in the class.
 */
using System.Text.RegularExpressions;
using Kentico.TestHost;
using Xunit;

namespace Kentico.CMSDesk.Tests
{
    /// <summary>
    /// File manager (on the application's files folder), content staging and the meta designer.
    /// </summary>
    public class DesignerTests : IClassFixture<Desk>
    {
        readonly Desk desk;

        /// <summary>
        /// xUnit passes the same fixture instance to every test of this class, so records created,
        /// renamed or deleted by one test remain visible to the tests that run after it.
        /// </summary>
        public DesignerTests(Desk desk)
        {
            this.desk = desk;
        }

        /// <summary>
        /// Each row pairs a desk path with a markup fragment the page must contain. Entity-encoded
        /// fragments such as &amp;#39; and &amp;quot; must match the page's encoded output
        /// character for character.
        /// </summary>
        [Theory]
        [InlineData("cmsdesk/filemanager/filemanagerframeset.aspx", "src=\"FileManagerTree.aspx?")]
        [InlineData("cmsdesk/filemanager/FileManagerMenu.aspx", "FileManagerTreeData.aspx?action=delete&idpath=")]
        [InlineData("cmsdesk/filemanager/FileManagerTree.aspx", "<span id=\"sub_/\"> Loading... </span>")]
        [InlineData("cmsdesk/filemanager/FileManagerTreeData.aspx?nodeid=/&action=expandnode", "nodeID_/sample.txt")]
        [InlineData("cmsdesk/filemanager/FileManagerListing.aspx?idpath=/", "<td>sample.txt</td>")]
        [InlineData("cmsdesk/filemanager/FileManagerEdit.aspx?idpath=/sample.txt", "value=\"sample.txt\"")]
        [InlineData("cmsdesk/filemanager/FileManagerNew.aspx?idpath=/", "Create a folder")]
        [InlineData("cmsdesk/filemanager/FileManagerProperties.aspx?idpath=/sample.txt", "id=\"lblFileSizeValue\">35 B<")]
        [InlineData("cmsdesk/filemanager/FileManagerPreviewFolder.aspx?idpath=/", "<a href=\"/files/sample.txt\"> sample.txt</a>")]
        [InlineData("cmsdesk/filemanager/FileViewFrameset.aspx?idpath=/sample.txt", "name=\"viewer\" src=\"/files/sample.txt\"")]
        [InlineData("cmsdesk/filemanager/FileViewHeader.aspx?idpath=/sample.txt&path=/files/sample.txt&style=selectimage", "SetUrl('/files/sample.txt')")]
        [InlineData("cmsdesk/tools/Staging/StagingFrameset.aspx", "src=\"StagingMenu.aspx\"")]
        [InlineData("cmsdesk/tools/Staging/StagingMenu.aspx", "location.href=&#39;ApproveChanges.aspx&#39;")]
        [InlineData("cmsdesk/tools/Staging/ManageServers.aspx", "value=\"New server\"")]
        [InlineData("cmsdesk/tools/Staging/EditServer.aspx?id=0", "id=\"lblHeader\">New server<")]
        [InlineData("cmsdesk/tools/Staging/ApproveChanges.aspx", "value=\"Synchronize all\"")]
        [InlineData("cmsdesk/tools/Staging/SynchronizationStatus.aspx?taskId=1", "id=\"lblHeader\">Synchronization status<")]
        [InlineData("cmsdesk/metadesigner/metadesignerframeset.aspx", "src=\"DesignerTree.aspx\"")]
        [InlineData("cmsdesk/metadesigner/DesignerMenu.aspx", "href=\"javascript:NewItem();\"")]
        [InlineData("cmsdesk/metadesigner/DesignerTree.aspx", "<span id=\"sub_/\"> Loading... </span>")]
        [InlineData("cmsdesk/metadesigner/DesignerTreeData.aspx?nodeid=/&action=expandnode", "nodeID_/resources")]
        [InlineData("cmsdesk/metadesigner/DesignerTreeData.aspx?nodeid=/apps/app_1&action=expandnode", "nodeID_/apps/app_1/class_5")]
        [InlineData("cmsdesk/metadesigner/DesignerTreeData.aspx?nodeid=/apps/app_1/class_5&action=expandnode", "nodeID_/apps/app_1/class_5/Transformations")]
        [InlineData("cmsdesk/metadesigner/DesignerRedirect.aspx?action=select&idpath=/apps/app_1/class_5/Queries", "Location: /cmsdesk/metadesigner/QueryList.aspx?classid=5")]
        [InlineData("cmsdesk/metadesigner/DesignerRedirect.aspx?action=new&idpath=/apps/app_1", "Location: /cmsdesk/metadesigner/TemplateWizard.aspx?applicationid=1&action=insert")]
        [InlineData("cmsdesk/metadesigner/ApplicationList.aspx", "<td>Mobile Store</td><td>mobilestore</td>")]
        [InlineData("cmsdesk/metadesigner/ApplicationEdit.aspx?id=2", "value=\"mobilestore\"")]
        [InlineData("cmsdesk/metadesigner/ClassList.aspx?applicationid=1", "href=\"ClassEdit.aspx?id=6&applicationid=1\"")]
        [InlineData("cmsdesk/metadesigner/ClassEdit.aspx?id=6&applicationid=1", "value=\"news\"")]
        [InlineData("cmsdesk/metadesigner/EditClassFields.aspx?class=cms.user", "UserName")]
        [InlineData("cmsdesk/metadesigner/EditTemplateFields.aspx?classid=5", "ArticleText")]
        [InlineData("cmsdesk/metadesigner/EditXMLSchema.aspx?classid=5", "xs:element name=&quot;ArticleName&quot;")]
        [InlineData("cmsdesk/metadesigner/AllowedList.aspx?classid=10", "<td>Newsletter</td><td>cms.newsletter</td>")]
        [InlineData("cmsdesk/metadesigner/AllowedAdd.aspx?classid=5", "id=\"lstClasses\"")]
        [InlineData("cmsdesk/metadesigner/QueryList.aspx?classid=5", "href=\"QueryEdit.aspx?queryid=cms.article.selectbypath\"")]
        [InlineData("cmsdesk/metadesigner/QueryEdit.aspx?queryid=cms.article.select", "value=\"select\"")]
        [InlineData("cmsdesk/metadesigner/TransformationList.aspx?classid=5", "href=\"TransformationEdit.aspx?transformation=cms.article.default\"")]
        [InlineData("cmsdesk/metadesigner/TransformationEdit.aspx?transformation=cms.article.default", "xsl:stylesheet")]
        [InlineData("cmsdesk/metadesigner/SettingsList.aspx?classid=5", "<td>cmseditpage</td><td>article_edit.aspx</td>")]
        [InlineData("cmsdesk/metadesigner/SettingsEdit.aspx?key=cms.article.tablename", "value=\"CMS_Article\"")]
        [InlineData("cmsdesk/metadesigner/PermissionNameList.aspx?classid=5", "<td>ExploreTree</td><td>ExploreTree</td>")]
        [InlineData("cmsdesk/metadesigner/PermissionNameEdit.aspx?id=1&resourceid=1", "value=\"Read\"")]
        [InlineData("cmsdesk/metadesigner/RelationshipNamesList.aspx", "<td>Is related to</td><td>isrelatedto</td>")]
        [InlineData("cmsdesk/metadesigner/RelationshipNameEdit.aspx?id=1", "value=\"isrelatedto\"")]
        [InlineData("cmsdesk/metadesigner/ResourceList.aspx", "<td>Content staging</td><td>CMS.ContentStaging</td>")]
        [InlineData("cmsdesk/metadesigner/ResourceEdit.aspx?id=8", "value=\"~/cmsdesk/tools/Staging/StagingFrameset.aspx\"")]
        [InlineData("cmsdesk/metadesigner/PageTemplateList.aspx", "<td>Home page</td><td>default.aspx</td>")]
        [InlineData("cmsdesk/metadesigner/PageTemplateEdit.aspx?filename=Category.aspx", "value=\"Product category\"")]
        [InlineData("cmsdesk/metadesigner/UserControlList.aspx", "id=\"lblHeader\">User controls<")]
        [InlineData("cmsdesk/metadesigner/UserControlEdit.aspx?action=insert", "id=\"lblUserControlFileName\">File name:<")]
        [InlineData("cmsdesk/metadesigner/CSSStylesEdit.aspx", "id=\"lblHeader\">CSS styles<")]
        [InlineData("cmsdesk/metadesigner/TemplateWizard.aspx?applicationid=1&action=insert", "id=\"lblStepHeader\">Step 1: Names<")]
        [InlineData("cmsdesk/metadesigner/ReloadMetadata.aspx", "alert('The metadata were reloaded.')")]
        [InlineData("cmsdesk/metadesigner/fck_InsertUserControls.aspx", "id=\"lstUserControls\"")]
        public void PageOpensWithItsContent(string url, string fragment)
        {
            // Only containment is checked, so the fragment may appear anywhere in the answer,
            // including inside scripts.
            Assert.Contains(fragment, desk.Open(url));
        }

        /// <summary>
        /// Opens the page first, then posts back to the same URL with a form built from that fresh
        /// copy plus the given pairs, which must come in name, value order. Returns the answer to
        /// the post.
        /// </summary>
        string Post(string url, params string[] fields)
        {
            return desk.App.Request(url, WebApplication.PostBack(desk.Open(url), fields));
        }

        /// <summary>
        /// Deletes one grid row by clicking its image delete button. It finds the button whose
        /// markup shares a line with the row text, then posts its click back to the list page and
        /// returns that answer.
        /// </summary>
        string DeleteRow(string list, string row)
        {
            string page = desk.Open(list);
            // The row text goes into the pattern unescaped, so it must hold no regex
            // metacharacters. The first button whose line contains it wins, and the button and the
            // row cell must sit on the same line of HTML, since [^\n]* stops at line breaks.
            string button = Regex.Match(page, "name=\"(QueryDataGrid1\\$ctl\\d+\\$btnDelete)\"[^\n]*" + row).Groups[1].Value;
            // An image input submits its click position as name.x and name.y, so both pairs are
            // posted to stand for a click on the button.
            return desk.App.Request(list, WebApplication.PostBack(page, button + ".x", "1", button + ".y", "1"));
        }

        [Fact]
        public void FileManagerCreatesCopiesRenamesMovesAndDeletes()
        {
            // Absolute path of the folder the file manager serves, used only by the finally block
            // to clear what the test left on disk.
            string files = System.IO.Path.Combine(WebApplication.RepositoryRoot, "002_KenticoCMSCMSDesk/src/files");
            try
            {
                const string newItem = "cmsdesk/filemanager/FileManagerNew.aspx?idpath=/";
                // Posting the folder radio as event target returns a page whose form is then used
                // for the folder name post. The next post must start from that answer rather than
                // a fresh copy, which is why Post is not used here.
                string page = desk.App.Request(newItem, WebApplication.PostBack(desk.Open(newItem), "__EVENTTARGET", "radFolder", "NewItem", "radFolder"));
                Assert.Contains("The folder was created.", desk.App.Request(newItem, WebApplication.PostBack(page, "NewItem", "radFolder", "txtFolderName", "DesignerTest", "btnOK", "OK")));

                const string treeData = "cmsdesk/filemanager/FileManagerTreeData.aspx?action=";
                // Copy, move and delete are plain requests to the tree data page, with action,
                // source and target paths in the query string. Their answers are ignored, and each
                // effect is checked afterwards through a listing or the tree.
                desk.Open(treeData + "copy&sourceIDPath=/sample.txt&idpath=/DesignerTest");
                Assert.Contains("<td>sample.txt</td>", desk.Open("cmsdesk/filemanager/FileManagerListing.aspx?idpath=/DesignerTest"));

                // Renaming to an .aspx name must be refused, leaving the copy as sample.txt for
                // the valid rename that follows.
                Assert.Contains("Files of this type are not allowed.", Post("cmsdesk/filemanager/FileManagerEdit.aspx?idpath=/DesignerTest/sample.txt", "FileAction", "radFileRename", "txtFileName", "copy.aspx", "btnFileOK", "OK"));
                Assert.Contains("The file was renamed.", Post("cmsdesk/filemanager/FileManagerEdit.aspx?idpath=/DesignerTest/sample.txt", "FileAction", "radFileRename", "txtFileName", "copy.txt", "btnFileOK", "OK"));
                // Moves the renamed copy from the test folder to the root. The two assertions
                // after it check both sides: present at the root and gone from the folder.
                desk.Open(treeData + "move&sourceIDPath=/DesignerTest/copy.txt&idpath=/");
                Assert.Contains("<td>copy.txt</td>", desk.Open("cmsdesk/filemanager/FileManagerListing.aspx?idpath=/"));
                Assert.DoesNotContain("copy.txt", desk.Open("cmsdesk/filemanager/FileManagerListing.aspx?idpath=/DesignerTest"));

                desk.Open(treeData + "delete&idpath=/copy.txt");
                // The folder is deleted after its only remaining file has been moved out.
                desk.Open(treeData + "delete&idpath=/DesignerTest");
                string root = desk.Open("cmsdesk/filemanager/FileManagerTreeData.aspx?nodeid=/&action=expandnode");
                Assert.DoesNotContain("copy.txt", root);
                Assert.DoesNotContain("DesignerTest", root);
            }
            finally
            {
                // Removes leftovers from whichever step failed: the moved copy at the root, an
                // .aspx copy if the refused rename wrote one, and the test folder with everything
                // in it.
                System.IO.File.Delete(files + "/copy.txt");
                System.IO.File.Delete(files + "/DesignerTest/copy.aspx");
                if (System.IO.Directory.Exists(files + "/DesignerTest"))
                {
                    System.IO.Directory.Delete(files + "/DesignerTest", true);
                }
            }
        }

        [Fact]
        public void FileManagerUploadsAFileAndUpdatesIt()
        {
            // Path on disk where the upload is expected to land; the test reads it to verify the
            // update and deletes it afterwards.
            string file = System.IO.Path.Combine(WebApplication.RepositoryRoot, "002_KenticoCMSCMSDesk/src/files/uploaded.txt");
            try
            {
                const string newItem = "cmsdesk/filemanager/FileManagerNew.aspx?idpath=/";
                // The three trailing arguments carry the upload: the name upload, the file name
                // and its bytes.
                Assert.Contains("The file was uploaded.", desk.App.Request(newItem, WebApplication.PostBack(desk.Open(newItem), "NewItem", "radFile", "btnOK", "OK"), "upload", "uploaded.txt", System.Text.Encoding.UTF8.GetBytes("first")));
                Assert.Contains("<td>uploaded.txt</td>", desk.Open("cmsdesk/filemanager/FileManagerListing.aspx?idpath=/"));
                // The same upload under an .aspx name must be turned away by the file type check.
                Assert.Contains("Files of this type are not allowed.", desk.App.Request(newItem, WebApplication.PostBack(desk.Open(newItem), "NewItem", "radFile", "btnOK", "OK"), "upload", "uploaded.aspx", System.Text.Encoding.UTF8.GetBytes("first")));

                const string edit = "cmsdesk/filemanager/FileManagerEdit.aspx?idpath=/uploaded.txt";
                // Selecting the update radio first returns a form with the update option chosen,
                // and the following post builds on that answer.
                string page = desk.App.Request(edit, WebApplication.PostBack(desk.Open(edit), "__EVENTTARGET", "radFileUpdate", "FileAction", "radFileUpdate"));
                Assert.Contains("The file was updated.", desk.App.Request(edit, WebApplication.PostBack(page, "FileAction", "radFileUpdate", "btnFileOK", "OK"), "upload", "new.txt", System.Text.Encoding.UTF8.GetBytes("second")));
                // The update was sent as new.txt, yet the content must land in uploaded.txt, the
                // file being edited, replacing first with second.
                Assert.Equal("second", System.IO.File.ReadAllText(file));
            }
            finally
            {
                System.IO.File.Delete(file);
                // Deletes an uploaded.aspx in case the refused upload was written anyway.
                System.IO.File.Delete(System.IO.Path.ChangeExtension(file, ".aspx"));
            }
        }

        [Fact]
        public void StagingServerIsAddedAndItsCompleteSynchronizationFailsToConnect()
        {
            // Port 9 on the loopback address is expected to refuse connections, as the status
            // assertion further down requires. A successful save answers with a redirect back to
            // the server list.
            Assert.Contains("Location: /cmsdesk/tools/Staging/ManageServers.aspx", Post("cmsdesk/tools/Staging/EditServer.aspx?id=0", "txtServerName", "Target", "txtServerURL", "http://127.0.0.1:9/SyncReceiver.asmx", "btnOK", "OK"));
            string servers = desk.Open("cmsdesk/tools/Staging/ManageServers.aspx");
            Assert.Contains("<td>Target</td>", servers);

            // Captures the postback target of the complete sync link in the Target row. The quotes
            // around it are HTML-encoded as &#39; in the markup, and \\$ matches the literal
            // dollar signs in the control name.
            string sync = Regex.Match(servers, "<td>Target</td><td><a[^>]*__doPostBack\\(&#39;(QueryDataGrid1\\$ctl\\d+\\$btnCompleteSync)&#39;").Groups[1].Value;
            // Raises the link's postback by posting its control name as __EVENTTARGET against the
            // server list form.
            desk.App.Request("cmsdesk/tools/Staging/ManageServers.aspx", WebApplication.PostBack(servers, "__EVENTTARGET", sync));

            string tasks = desk.Open("cmsdesk/tools/Staging/ApproveChanges.aspx");
            Assert.Contains("<td>Update document /home</td>", tasks);
            // Link to the status page of the first task marked FAILED; its taskId is read from the
            // href instead of being fixed.
            string status = Regex.Match(tasks, "href=\"(SynchronizationStatus.aspx\\?taskId=\\d+)\" target=\"_blank\">FAILED</a>").Groups[1].Value;
            Assert.Matches("<td>Target</td><td>[^<]*</td><td>Error: ConnectFailure \\(Connection refused\\)", desk.Open("cmsdesk/tools/Staging/" + status));

            // After Synchronize all, the same status page must list Target twice.
            desk.App.Request("cmsdesk/tools/Staging/ApproveChanges.aspx", WebApplication.PostBack(tasks, "btnSyncAll", "Synchronize all"));
            Assert.Equal(2, Regex.Matches(desk.Open("cmsdesk/tools/Staging/" + status), "<td>Target</td>").Count);

            // Takes the first selection checkbox in the grid, read from the task list fetched
            // before synchronizing, and posts it checked together with Delete selected.
            string check = Regex.Match(tasks, "name=\"(QueryDataGrid1\\$ctl\\d+\\$chkSelect)\"").Groups[1].Value;
            desk.App.Request("cmsdesk/tools/Staging/ApproveChanges.aspx", WebApplication.PostBack(tasks, check, "on", "btnDeleteSelected", "Delete selected"));
            Assert.DoesNotContain("<td>Update document /</td>", desk.Open("cmsdesk/tools/Staging/ApproveChanges.aspx"));
        }

        [Fact]
        public void NewApplicationIsListedInTheTreeAndDeleted()
        {
            // A new application must show up under the /apps node of the designer tree before it
            // is deleted through its list row.
            Assert.Contains("The application was created.", Post("cmsdesk/metadesigner/ApplicationEdit.aspx?action=insert", "txtApplicationDisplayName", "Catalogue", "txtApplicationName", "catalogue", "btnOK", "OK"));
            Assert.Contains("Catalogue", desk.Open("cmsdesk/metadesigner/DesignerTreeData.aspx?nodeid=/apps&action=expandnode"));

            DeleteRow("cmsdesk/metadesigner/ApplicationList.aspx", "<td>Catalogue</td>");
            Assert.DoesNotContain("Catalogue", desk.Open("cmsdesk/metadesigner/ApplicationList.aspx"));
        }

        [Fact]
        public void ApplicationWithClassesIsNotDeleted()
        {
            // Mobile Store owns classes, so the delete must answer with the error label and leave
            // the row in the list.
            Assert.Contains("id=\"lblError\">The application cannot be deleted because it still contains classes.<", DeleteRow("cmsdesk/metadesigner/ApplicationList.aspx", "<td>Mobile Store</td>"));
            Assert.Contains("<td>Mobile Store</td>", desk.Open("cmsdesk/metadesigner/ApplicationList.aspx"));
        }

        [Fact]
        public void NewResourceAndItsPermissionNameAreListed()
        {
            Assert.Contains("The resource was created.", Post("cmsdesk/metadesigner/ResourceEdit.aspx?action=insert", "txtResourceDisplayName", "Reports", "txtResourceName", "CMS.Reports", "btnOK", "OK"));
            // The new resource's id is read from the edit link on the same HTML line as its
            // display name, since the application assigns it.
            string id = Regex.Match(desk.Open("cmsdesk/metadesigner/ResourceList.aspx"), "href=\"ResourceEdit.aspx\\?id=(\\d+)\"[^\n]*<td>Reports</td>").Groups[1].Value;

            // The permission name is created under the resource through the resourceid in the
            // query string.
            Assert.Contains("The permission name was created.", Post("cmsdesk/metadesigner/PermissionNameEdit.aspx?action=insert&resourceid=" + id, "txtPermissionDisplayName", "Read reports", "txtPermissionName", "ReadReports", "btnOK", "OK"));
            Assert.Contains("<td>ReadReports</td>", desk.Open("cmsdesk/metadesigner/PermissionNameList.aspx?resourceid=" + id));
        }

        [Fact]
        public void RelationshipNameIsRenamed()
        {
            Assert.Contains("The changes were saved.", Post("cmsdesk/metadesigner/RelationshipNameEdit.aspx?id=1", "txtRelationshipDisplayName", "Belongs to", "txtRelationshipName", "belongsto", "btnOK", "OK"));
            Assert.Contains("<td>Belongs to</td>", desk.Open("cmsdesk/metadesigner/RelationshipNamesList.aspx"));
        }

        [Fact]
        public void NewRelationshipNameIsDeleted()
        {
            Post("cmsdesk/metadesigner/RelationshipNameEdit.aspx?action=insert", "txtRelationshipDisplayName", "Replaces", "txtRelationshipName", "replaces", "btnOK", "OK");
            DeleteRow("cmsdesk/metadesigner/RelationshipNamesList.aspx", "<td>Replaces</td>");
            Assert.DoesNotContain("Replaces", desk.Open("cmsdesk/metadesigner/RelationshipNamesList.aspx"));
        }

        [Fact]
        public void TemplateWizardCreatesAContainerDocumentType()
        {
            const string wizard = "cmsdesk/metadesigner/TemplateWizard.aspx?applicationid=1&action=insert";
            try
            {
                // Control names carry the wizard step's user control prefix, and each step posts
                // Next against the answer of the step before.
                string page = Post(wizard, "TemplateWizard_Names1$txtDisplayName", "Designer test", "TemplateWizard_Names1$txtCodeName", "designertest", "btnNext", "Next");
                Assert.Contains("Step 2: Data table", page);
                // Choosing the container table type leads straight to step 5, skipping steps 3 and
                // 4.
                page = desk.App.Request(wizard, WebApplication.PostBack(page, "TemplateWizard_Table1$TableType", "radContainer", "btnNext", "Next"));
                Assert.Contains("Step 5: Parent document types", page);
                // Picks list value 2 as the allowed parent; the last assertion expects the new
                // type in the allowed list of class 2.
                Assert.Contains("The new document type is ready.", desk.App.Request(wizard, WebApplication.PostBack(page, "TemplateWizard_ParentTemplates1$lstParentClasses", "2", "btnNext", "Next")));
                Assert.Contains("<td>Designer test</td><td>cms.designertest</td>", desk.Open("cmsdesk/metadesigner/ClassList.aspx?applicationid=1"));
                Assert.Contains("<td>Designer test</td>", desk.Open("cmsdesk/metadesigner/AllowedList.aspx?classid=2"));
            }
            finally
            {
                // Metadata folder named after the new code name, removed so the type does not stay
                // in the metadata after the run.
                string folder = System.IO.Path.Combine(WebApplication.RepositoryRoot, "002_KenticoCMSCMSDesk/src/metadata/cms/designertest");
                if (System.IO.Directory.Exists(folder))
                {
                    System.IO.Directory.Delete(folder, true);
                }
            }
        }

        [Fact]
        public void ClassPropertiesAndAllowedChildTypesAreSaved()
        {
            // Saves class 5 under a new display name. The list then must show it beside
            // cms.article, so the code name keeps its cms. prefix.
            Assert.Contains("The changes were saved.", Post("cmsdesk/metadesigner/ClassEdit.aspx?id=5&applicationid=1", "txtClassDisplayName", "Article page", "txtClassName", "article", "chkIsCoupledClass", "on", "chkUseVersioning", "on", "drpWorkflow", "1", "btnOK", "OK"));
            Assert.Contains("<td>Article page</td><td>cms.article</td>", desk.Open("cmsdesk/metadesigner/ClassList.aspx?applicationid=1"));
            // Without an id in the query string, the same page creates a class instead of editing
            // one.
            Assert.Contains("The class was created.", Post("cmsdesk/metadesigner/ClassEdit.aspx?applicationid=1", "txtClassDisplayName", "Gadget", "txtClassName", "gadget", "chkUseVersioning", "on", "drpWorkflow", "1", "btnOK", "OK"));
            Assert.Contains("<td>Gadget</td><td>cms.gadget</td>", desk.Open("cmsdesk/metadesigner/ClassList.aspx?applicationid=1"));

            // Searching fills the class list box, and the choice is posted against the search
            // answer rather than a fresh copy of the page.
            string found = Post("cmsdesk/metadesigner/AllowedAdd.aspx?classid=5", "txtSearch", "Folder", "btnSearch", "Search");
            desk.App.Request("cmsdesk/metadesigner/AllowedAdd.aspx?classid=5", WebApplication.PostBack(found, "lstClasses", "2", "btnOK", "OK"));
            Assert.Contains("<td>Folder</td><td>cms.folder</td>", desk.Open("cmsdesk/metadesigner/AllowedList.aspx?classid=5"));
        }

        [Fact]
        public void CssStylesAreSaved()
        {
            Assert.Contains("The changes were saved.", Post("cmsdesk/metadesigner/CSSStylesEdit.aspx", "txtStyles", "body { color: navy; }", "btnOK", "OK"));
            Assert.Contains("body { color: navy; }</textarea>", desk.Open("cmsdesk/metadesigner/CSSStylesEdit.aspx"));
        }

        [Fact]
        public void QueryIsAddedToAClass()
        {
            // The query is stored in the article class's queries.config, so the original bytes are
            // kept and written back whatever the outcome.
            string file = System.IO.Path.Combine(WebApplication.RepositoryRoot, "002_KenticoCMSCMSDesk/src/metadata/cms/article/queries.config");
            byte[] original = System.IO.File.ReadAllBytes(file);
            try
            {
                Assert.Contains("The changes were saved.", Post("cmsdesk/metadesigner/QueryEdit.aspx?action=insert&classid=5", "txtQueryID", "selectnames", "txtQueryText", "SELECT ArticleName FROM CMS_Article", "lstQueryType", "querytext", "btnOK", "OK"));
                Assert.Contains("href=\"QueryEdit.aspx?queryid=cms.article.selectnames\"", desk.Open("cmsdesk/metadesigner/QueryList.aspx?classid=5"));
                Assert.Contains("SELECT ArticleName FROM CMS_Article</textarea>", desk.Open("cmsdesk/metadesigner/QueryEdit.aspx?queryid=cms.article.selectnames"));
            }
            finally
            {
                System.IO.File.WriteAllBytes(file, original);
            }
        }

        [Fact]
        public void SettingIsAddedAndAnExistingKeyRefused()
        {
            string file = System.IO.Path.Combine(WebApplication.RepositoryRoot, "002_KenticoCMSCMSDesk/src/metadata/cms/article/settings.config");
            byte[] original = System.IO.File.ReadAllBytes(file);
            try
            {
                // Keys are listed in lower case, so CMSListPage appears as cmslistpage.
                Assert.Contains("The changes were saved.", Post("cmsdesk/metadesigner/SettingsEdit.aspx?action=insert&classid=5", "txtKey", "CMSListPage", "txtValue", "articles.aspx", "btnOK", "OK"));
                Assert.Contains("<td>cmslistpage</td><td>articles.aspx</td>", desk.Open("cmsdesk/metadesigner/SettingsList.aspx?classid=5"));
                // tablename already exists for cms.article, as the page theory shows, so a second
                // insert must not report saved.
                Assert.DoesNotContain("The changes were saved.", Post("cmsdesk/metadesigner/SettingsEdit.aspx?action=insert&classid=5", "txtKey", "tablename", "txtValue", "x", "btnOK", "OK"));
            }
            finally
            {
                System.IO.File.WriteAllBytes(file, original);
            }
        }

        [Fact]
        public void UserControlIsRegisteredOfferedToTheEditorAndDeleted()
        {
            string file = System.IO.Path.Combine(WebApplication.RepositoryRoot, "002_KenticoCMSCMSDesk/src/metadata/_UserControls/usercontrols.config");
            byte[] original = System.IO.File.ReadAllBytes(file);
            try
            {
                // A registered control must be offered in the editor's insert dialog, with its
                // file name as the option value.
                Assert.Contains("The changes were saved.", Post("cmsdesk/metadesigner/UserControlEdit.aspx?action=insert", "txtUserControlName", "Weather", "txtUserControlFileName", "weather", "txtUserControlParameterName", "City", "txtUserControlDescription", "Shows the weather.", "btnOK", "OK"));
                Assert.Contains("value=\"weather\">Weather</option>", desk.Open("cmsdesk/metadesigner/fck_InsertUserControls.aspx"));

                const string list = "cmsdesk/metadesigner/UserControlList.aspx";
                string page = desk.Open(list);
                Assert.Contains("<td>Weather</td><td>weather</td>", page);
                // This grid's controls are named BasicDataGrid1, not QueryDataGrid1, so DeleteRow
                // cannot find them and the click is posted here directly.
                string row = Regex.Match(page, "name=\"(BasicDataGrid1\\$ctl\\d+\\$btnDelete)\"[^\n]*<td>Weather</td>").Groups[1].Value;
                desk.App.Request(list, WebApplication.PostBack(page, row + ".x", "1", row + ".y", "1"));
                Assert.DoesNotContain("Weather", desk.Open(list));
            }
            finally
            {
                System.IO.File.WriteAllBytes(file, original);
            }
        }

        [Fact]
        public void AscxTransformationIsCreatedListedAndDeleted()
        {
            string file = System.IO.Path.Combine(WebApplication.RepositoryRoot, "002_KenticoCMSCMSDesk/src/metadata/cms/article/Transformations/preview.ascx");
            try
            {
                // The finally block deletes preview.ascx in the class's Transformations folder,
                // where this transformation is expected on disk.
                Assert.Contains("The changes were saved.", Post("cmsdesk/metadesigner/TransformationEdit.aspx?classid=5", "TransformationType", "radioASCXTransformation", "txtTransformationName", "preview", "txtTransformation", "<%# Eval(\"ArticleName\") %>", "btnOK", "OK"));
                // The saved code comes back HTML-encoded inside the textarea.
                Assert.Contains("&lt;%# Eval(&quot;ArticleName&quot;) %&gt;</textarea>", desk.Open("cmsdesk/metadesigner/TransformationEdit.aspx?transformation=cms.article.preview"));

                const string list = "cmsdesk/metadesigner/TransformationList.aspx?classid=5";
                string page = desk.Open(list);
                // This grid is named Grid1, so the delete button is located here instead of
                // through DeleteRow.
                string row = Regex.Match(page, "name=\"(Grid1\\$ctl\\d+\\$btnDelete)\"[^\n]*<td>preview</td>").Groups[1].Value;
                desk.App.Request(list, WebApplication.PostBack(page, row + ".x", "1", row + ".y", "1"));
                Assert.DoesNotContain("<td>preview</td>", desk.Open(list));
            }
            finally
            {
                System.IO.File.Delete(file);
            }
        }

        [Fact]
        public void StagingServerIsDeleted()
        {
            // Any address works here, since the server is only saved and deleted, never
            // synchronized.
            Post("cmsdesk/tools/Staging/EditServer.aspx?id=0", "txtServerName", "Gone", "txtServerURL", "http://127.0.0.1:9/SyncReceiver.asmx", "btnOK", "OK");
            DeleteRow("cmsdesk/tools/Staging/ManageServers.aspx", "<td>Gone</td>");
            Assert.DoesNotContain("<td>Gone</td>", desk.Open("cmsdesk/tools/Staging/ManageServers.aspx"));
        }

        [Fact]
        public void FileManagerPathsStayInsideTheFilesFolder()
        {
            // A path climbing out of the files folder with /../ must make the tree data page
            // answer with a 500 status instead of deleting web.config.
            Assert.StartsWith("500", desk.App.Request("cmsdesk/filemanager/FileManagerTreeData.aspx?action=delete&idpath=/../web.config", null));
        }
    }
}
