/*
 * Exercises the content pages through the shared Desk fixture. Pages are fetched with Open and
 * forms are posted by replaying a freshly opened page with given fields. Uploads use the Request
 * overload that adds a named file part. The tests open pages, copy, move and delete documents
 * through the tree data, and insert and edit documents through both the type-specific and the
 * generic edit pages. They also import files, manage attachments, and change properties, products
 * and search. When a test needs an id the server assigns, it extracts it with a regular expression
 * from the tree data or a page, then reads the result back through another page.
 */
using System.Collections.Specialized;
using System.Text.RegularExpressions;
using System.Web;
using Kentico.TestHost;
using Xunit;

namespace Kentico.CMSDesk.Tests
{
    public class ContentTests : IClassFixture<Desk>
    {
        readonly Desk desk;

        public ContentTests(Desk desk)
        {
            this.desk = desk;
        }

        /// <summary>
        /// Posts the page's form with the given fields; returns the answer.
        /// </summary>
        string Post(string url, params string[] fields)
        {
            // Opening first means the post carries the form as the server last rendered it.
            return desk.App.Request(url, WebApplication.PostBack(desk.Open(url), fields));
        }

        /// <summary>
        /// For pages that redirect, the expected fragment is a Location header, which appears in
        /// the text Open returns. For the others it is a piece of the rendered HTML.
        /// </summary>
        [Theory]
        [InlineData("cmsdesk/content/contentframeset.aspx", "src=\"viewframeset.aspx?idpath=%2f")]
        [InlineData("cmsdesk/content/ContentTree.aspx", "PageName = \"TreeData.aspx\"")]
        [InlineData("cmsdesk/content/menu.aspx?style=&idpath=/7", "<input type=\"hidden\" id=\"idpath\" value=\"/7\" />")]
        [InlineData("cmsdesk/content/listing.aspx?idpath=/7", "Car charger")]
        [InlineData("cmsdesk/content/SelectNodeFrameset.aspx?targetID=FCKEditorLinkDialog&selectiontype=link", "SelectNodeMenu.aspx?targetID=FCKEditorLinkDialog")]
        [InlineData("cmsdesk/content/SelectNodeMenu.aspx", "tree.aspx")]
        [InlineData("cmsdesk/content/SelectNodeDialog.aspx?idpath=/7", "Products")]
        [InlineData("cmsdesk/content/SelectNodeView.aspx?ftbname=x&idpath=/7/8/9", "<td>File name</td>")]
        [InlineData("cmsdesk/content/viewframeset.aspx?idpath=/2", "ViewHeader.aspx")]
        [InlineData("cmsdesk/content/ViewHeader.aspx?idpath=/2", "name=\"ViewMode\" value=\"radShowPublishedVersion\"")]
        [InlineData("cmsdesk/content/view.aspx?idpath=/2", "Location: /home.aspx")]
        [InlineData("cmsdesk/browse/default.aspx", "browsemenu.aspx")]
        [InlineData("cmsdesk/browse/browsemenu.aspx?action=browse", "redirBrowse.aspx?target=")]
        [InlineData("cmsdesk/browse/redirBrowse.aspx?target=/home", "Location: /home")]
        [InlineData("cmsdesk/content/BrowseAndEditFrameset.aspx?pathtype=aliaspath&path=/home&mode=edit&classname=cms.menuitem&closeandupdate=1", "src=\"edit.aspx?newwindow=true&idpath=%2f2")]
        [InlineData("cmsdesk/content/empty.aspx?idpath=%2f2&culture=&mode=edit&classname=cms.menuitem&closeandupdate=1", "+ '&closeandupdate=1'; }")]
        [InlineData("cmsdesk/content/NewDoc.aspx?idpath=/7", "value=\"mobilestore.phone\">Mobile phone")]
        [InlineData("cmsdesk/content/new.aspx?idpath=/7", "value=\"cms.news\">News")]
        [InlineData("cmsdesk/content/edit.aspx?idpath=/2", "Location: /cmsdesk/content/menuitem_edit.aspx?idpath=/2&action=edit")]
        [InlineData("cmsdesk/content/menuitem_edit.aspx?idpath=/2&action=edit&defaultcultureidpath=", "value=\"Home\"")]
        [InlineData("cmsdesk/content/SelectTemplateListing.aspx", "Product category")]
        [InlineData("cmsdesk/content/EditNonCoupled.aspx?idpath=/7&action=insert&classname=cms.folder", "txtNodeName")]
        [InlineData("cmsdesk/content/properties.aspx?idpath=/2", "Global Administrator (administrator)")]
        [InlineData("cmsdesk/content/delete.aspx?idpath=/7/11", "btnYes")]
        [InlineData("cmsdesk/content/NewCultureVersion.aspx?idpath=/2", "btnCreateNew")]
        [InlineData("cmsdesk/content/Relationships.aspx?idpath=/2/3", "<td>Featured product</td><td>Is related to</td><td>Nokia 6230i</td>")]
        [InlineData("cmsdesk/content/attachments.aspx?idpath=/2", "Upload file:")]
        [InlineData("cmsdesk/tools/FileImport/importedfileslist.aspx", "<td>/pricelist.txt</td>")]
        [InlineData("cmsdesk/content/products.aspx?idpath=/7/8/9", "value=\"6230I\"")]
        [InlineData("cmsdesk/content/Search.aspx", "CMSSearchDialog1$txtSearchFor")]
        public void PageOpens(string url, string expected)
        {
            Assert.Contains(expected, desk.Open(url));
        }

        [Fact]
        public void TreeDataCopiesMovesAndDeletesDocuments()
        {
            // Tree actions are plain GET requests. /7/11 is copied under /4, /7/12 is moved under
            // /4, and /7/8/10 is deleted in culture en-us with destroy=false.
            desk.Open("cmsdesk/content/TreeData.aspx?action=copy&sourceIDPath=/7/11&idpath=/4");
            desk.Open("cmsdesk/content/TreeData.aspx?action=move&sourceIDPath=/7/12&idpath=/4");
            desk.Open("cmsdesk/content/TreeData.aspx?action=delete&idpath=/7/8/10&destroy=false&culture=en-us");

            // Expanding /4 returns its children as tree data, where both the copy and the moved
            // document must appear.
            string news = desk.Open("cmsdesk/content/TreeData.aspx?nodeid=/4&value=/4&action=expandnode");
            Assert.Contains(">Car charger", news);
            Assert.Contains(">Bluetooth headset HS-3<", news);
            // The copy leaves Car charger under /7 as well, while the moved headset is gone from
            // there.
            string products = desk.Open("cmsdesk/content/listing.aspx?idpath=/7");
            Assert.Contains("Car charger", products);
            Assert.DoesNotContain("Bluetooth headset HS-3", products);
            // The deleted document no longer appears in its parent's listing.
            Assert.DoesNotContain("Nokia 6680", desk.Open("cmsdesk/content/listing.aspx?idpath=/7/8"));
        }

        [Fact]
        public void TypeChosenInNewDocIsInsertedThroughItsEditPage()
        {
            // Choosing a type in NewDoc answers with a redirect to that type's edit page in insert
            // mode under the same parent.
            string chosen = Post("cmsdesk/content/NewDoc.aspx?idpath=/7", "lstClasses", "cms.menuitem", "btnOK", "OK");
            Assert.Contains("Location: /cmsdesk/content/menuitem_edit.aspx?idpath=/7&action=insert", chosen);

            // Inserting through the menu-item editor answers with the RefreshAfterInsert script,
            // and the listing of /7 then shows the caption.
            Assert.Contains("RefreshAfterInsert", Post("cmsdesk/content/menuitem_edit.aspx?idpath=/7&action=insert", "txtMenuItemCaption", "Accessories", "txtMenuItemOrder", "4", "txtPageTemplate", "Category.aspx", "btnOK", "OK"));
            Assert.Contains("Accessories", desk.Open("cmsdesk/content/listing.aspx?idpath=/7"));
        }

        [Theory]
        [InlineData("/7", true)]
        [InlineData("/7/8/9", false)]
        public void NewDocShowsEitherTheAllowedTypesOrThatNoneIsAllowed(string idPath, bool allowed)
        {
            // /7 allows child types and /7/8/9 allows none. The page shows exactly one of the type
            // list and the message, never both.
            string page = desk.Open("cmsdesk/content/NewDoc.aspx?idpath=" + idPath);

            Assert.Equal(allowed, page.Contains("name=\"lstClasses\""));
            Assert.Equal(!allowed, page.Contains("No document types are allowed under this document."));
        }

        [Fact]
        public void MenuItemTypeChosenPostsBackAndShowsItsPanel()
        {
            const string url = "cmsdesk/content/menuitem_edit.aspx?idpath=/2&action=edit";
            string page = desk.Open(url);
            // The type list posts back on change, and before that the URL box is not rendered.
            Assert.Matches("<select name=\"drpMenuItemType\" onchange=\"[^\"]*__doPostBack", page);
            Assert.DoesNotContain("name=\"txtMenuItemURL\"", page);

            // This imitates the automatic postback: __EVENTTARGET names the drop-down and its
            // value becomes pageurl. The answer swaps the template box for the URL box.
            string chosen = desk.App.Request(url, WebApplication.PostBack(page, "__EVENTTARGET", "drpMenuItemType", "drpMenuItemType", "pageurl"));
            Assert.Contains("name=\"txtMenuItemURL\"", chosen);
            Assert.DoesNotContain("name=\"txtPageTemplate\"", chosen);
        }

        [Fact]
        public void CMSFormOfEditInsertsAProduct()
        {
            // Generic form fields carry the CMSForm1$ctl00$ prefix. The price is posted with a
            // decimal point, as 9.9.
            Post("cmsdesk/content/edit.aspx?idpath=/7&action=insert&classname=cms.product", "CMSForm1$ctl00$ProductName", "Travel charger", "CMSForm1$ctl00$ProductPrice", "9.9", "CMSForm1$ctl00$btnOK", "OK");

            Assert.Contains("Travel charger", desk.Open("cmsdesk/content/listing.aspx?idpath=/7"));
        }

        [Fact]
        public void CMSFormOfEditInsertsAnUploadedFile()
        {
            const string url = "cmsdesk/content/edit.aspx?idpath=/2&action=insert&classname=cms.file";
            // The description and OK travel with a file part named after the upload control, with
            // the file name manual.txt and the text as its bytes.
            desk.App.Request(url, WebApplication.PostBack(desk.Open(url), "CMSForm1$ctl00$FileDescription", "Manual", "CMSForm1$ctl00$btnOK", "OK"), "CMSForm1$ctl00$FileBinary$fileUpload", "manual.txt", System.Text.Encoding.UTF8.GetBytes("Read me first."));

            // Tree data escapes quotes with a backslash, so the pattern matches backslash-quote
            // literally. It captures the id path of the /2 child whose title is the uploaded file
            // name.
            string idPath = Regex.Match(desk.Open("cmsdesk/content/TreeData.aspx?nodeid=/2&value=/2&action=expandnode"), @"nodeTxt_(/2/\d+)\\"" class=\\""TreeNodeText\\"" title=\\""manual.txt").Groups[1].Value;
            string view = desk.Open("cmsdesk/content/ViewFile.aspx?idpath=" + idPath);
            // ViewFile links to GetFile.aspx?nodeid=N with a leading slash. The slash is dropped
            // so Open gets an application-relative path, and the answer must hold the uploaded
            // text.
            Assert.Contains("Read me first.", desk.Open(Regex.Match(view, "href=\"/(GetFile.aspx\\?nodeid=\\d+)\"").Groups[1].Value));
        }

        [Fact]
        public void EditNonCoupledInsertsAFolder()
        {
            // A folder has no type-specific editor, so it is inserted through EditNonCoupled with
            // just a node name. The listing of /4 then shows it.
            Assert.Contains("RefreshAfterInsert", Post("cmsdesk/content/EditNonCoupled.aspx?idpath=/4&action=insert&classname=cms.folder", "txtNodeName", "Archive", "btnOK", "OK"));

            Assert.Contains("Archive", desk.Open("cmsdesk/content/listing.aspx?idpath=/4"));
        }

        [Theory]
        [InlineData("cmsdesk/content/article_edit.aspx?idpath=/2/3&action=edit", "txtArticleName", "Featured: Nokia 6230i")]
        [InlineData("cmsdesk/content/news_edit.aspx?idpath=/4/6&action=edit", "txtNewsTitle", "Our store is open")]
        [InlineData("cmsdesk/content/phone_edit.aspx?idpath=/7/8/9&action=edit", "txtPhoneName", "Nokia 6230i black")]
        [InlineData("cmsdesk/content/edit.aspx?idpath=/7/11", "CMSForm1$ctl00$ProductName", "Car charger 12V")]
        public void EditPageSavesTheDocument(string url, string field, string value)
        {
            string page = desk.Open(url);
            // Pages built on the generic form name their OK button with the CMSForm1$ctl00$
            // prefix, and the type-specific pages use btnOK.
            string button = page.Contains("CMSForm1$ctl00$btnOK") ? "CMSForm1$ctl00$btnOK" : "btnOK";

            desk.App.Request(url, WebApplication.PostBack(page, field, value, button, "OK"));

            // Reopening the page must render the posted value in the field.
            Assert.Contains("value=\"" + value + "\"", desk.Open(url));
        }

        [Theory]
        [InlineData("/2", "default.aspx", "Category.aspx")]
        [InlineData("/7/8", "Category.aspx", "default.aspx")]
        public void MenuItemIsSavedAsItsEditorRendersIt(string idPath, string template, string chosen)
        {
            string url = "cmsdesk/content/menuitem_edit.aspx?idpath=" + idPath + "&action=edit";
            string page = desk.Open(url);
            // Each menu item starts with the template the case expects, and the test switches it
            // to the other one.
            Assert.Contains("value=\"" + template + "\"", page);

            // The rendered editor values are copied into the form explicitly. The pattern catches
            // text inputs (value optional), checked checkboxes, and each select's selected option.
            NameValueCollection form = WebApplication.PostBack(page, "btnOK", "OK");
            foreach (Match m in Regex.Matches(page, "<input type=\"text\"(?: value=\"([^\"]*)\")? name=\"([^\"]*)\"|<input id=\"[^\"]*\" type=\"checkbox\" name=\"([^\"]*)\" (checked)|<select name=\"([^\"]*)\"[^>]*>\\s*(?:<option value[^>]*>[^<]*</option>\\s*)*<option selected=\"selected\" value=\"([^\"]*)\""))
            {
                // Each alternative fills only one of the name groups (2, 3 or 5), so joining them
                // yields the single name. The value is likewise the decoded text, on for a checked
                // box, or the selected option's value. For example, a checked box sets its name to
                // on.
                form[m.Groups[2].Value + m.Groups[3].Value + m.Groups[5].Value] = HttpUtility.HtmlDecode(m.Groups[1].Value) + (m.Groups[4].Success ? "on" : "") + m.Groups[6].Value;
            }
            // The picker URL is taken from the window.open call in the page, which names the
            // controls it fills.
            string listing = "cmsdesk/content/" + Regex.Match(page, "window.open\\('(SelectTemplateListing.aspx\\?ControlIDHid=txtPageTemplate&ControlIDTxt=[^']+)'").Groups[1].Value;
            string ok = desk.App.Request(listing, WebApplication.PostBack(desk.Open(listing), "lstTemplates", chosen, "btnOK", "OK"));
            // The picker's OK answer sets the template box by script. That value is copied into
            // the form as the browser would copy it.
            form["txtPageTemplate"] = Regex.Match(ok, "getElementById\\('txtPageTemplate'\\).value = '([^']*)'").Groups[1].Value;
            // Each path gets its own title, so the reload below shows that this save took effect.
            form["txtPageTitle"] = "Mobile Store " + idPath;
            Assert.Contains("The changes were saved.", desk.App.Request(url, form));
            // Both the new title and the chosen template must come back from a fresh opening.
            Assert.Contains("value=\"Mobile Store " + idPath + "\"", page = desk.Open(url));
            Assert.Contains("value=\"" + chosen + "\"", page);
        }

        [Fact]
        public void ImportedFileIsAFileDocumentThatViewFileAndGetFileShow()
        {
            // The checked file is imported under alias path /home, and the answer reports how many
            // files were imported.
            string imported = Post("cmsdesk/tools/FileImport/importedfileslist.aspx", "DataGrid1$ctl01$chkSelect", "on", "txtTargetAliasPath_name", "/home", "btnStartImport", "Start the import");
            Assert.Contains("1 files were imported.", imported);

            // The imported file's id path is found as in the upload test, by its title in the tree
            // data of /2.
            string idPath = Regex.Match(desk.Open("cmsdesk/content/TreeData.aspx?nodeid=/2&value=/2&action=expandnode"), @"nodeTxt_(/2/\d+)\\"" class=\\""TreeNodeText\\"" title=\\""pricelist.txt").Groups[1].Value;

            string view = desk.Open("cmsdesk/content/ViewFile.aspx?idpath=" + idPath);
            // The view shows the file's alias path under /home.
            Assert.Contains("/home/pricelist.txt", view);
            // GetFile serves the imported content, so a line of the price list must appear.
            Assert.Contains("Nokia 6680 449", desk.Open(Regex.Match(view, "href=\"/(GetFile.aspx\\?nodeid=\\d+)\"").Groups[1].Value));
        }

        [Fact]
        public void AttachmentIsUploadedListedAndDeleted()
        {
            // The document is checked out before the upload, and the check-out is undone at the
            // end, so it is left as the test found it.
            const string lockUrl = "cmsdesk/content/lock.aspx?idpath=/2/3", url = "cmsdesk/content/attachments.aspx?idpath=/2/3";
            Post(lockUrl, "btnCheckOut", "Check out");
            // The file goes in a part named upload together with Save. The listing then shows it
            // under a numbered name, leaflet-0001.txt.
            desk.App.Request(url, WebApplication.PostBack(desk.Open(url), "btnSave", "Save"), "upload", "leaflet.txt", System.Text.Encoding.UTF8.GetBytes("leaflet"));
            string page = desk.Open(url);
            Assert.Contains("<td>leaflet-0001.txt</td>", page);

            // Delete links post back through __doPostBack with apostrophes encoded as &#39;. The
            // link's control id is extracted and posted as __EVENTTARGET.
            string delete = Regex.Match(page, "__doPostBack\\(&#39;(CMSDataGrid1\\$ctl\\d+\\$deleteButton)&#39;").Groups[1].Value;
            desk.App.Request(url, WebApplication.PostBack(page, "__EVENTTARGET", delete));
            Assert.DoesNotContain("leaflet-0001.txt", desk.Open(url));
            Post(lockUrl, "btnUndoCheckOut", "Undo check-out");
        }

        [Fact]
        public void PhonePhotoIsUploadedIntoTheFilesFolder()
        {
            // Uploaded photos land under the files folder of the repository, so the folder is
            // removed in finally even when an assertion fails.
            string folder = System.IO.Path.Combine(WebApplication.RepositoryRoot, "002_KenticoCMSCMSDesk/src/files/products");
            try
            {
                const string url = "cmsdesk/content/phone_edit.aspx?idpath=/7/8/9&action=edit";
                // The three bytes are posted as photo.jpg together with OK. They are compared byte
                // for byte below.
                desk.App.Request(url, WebApplication.PostBack(desk.Open(url), "btnOK", "OK"), "upload", "photo.jpg", new byte[] { 0xFF, 0xD8, 0xFF });
                // The image source may have several slashes after /files (the /+). The captured
                // rest, such as /subfolder/photo.jpg, is appended to the folder path to read the
                // stored file.
                string photo = Regex.Match(desk.Open(url), "id=\"imgPhonePhoto\" src=\"/files/+products(/[^/]+/photo.jpg)\"").Groups[1].Value;
                Assert.Equal(new byte[] { 0xFF, 0xD8, 0xFF }, System.IO.File.ReadAllBytes(folder + photo));
            }
            finally
            {
                if (System.IO.Directory.Exists(folder))
                {
                    // The delete is recursive because the photo sits in a subfolder.
                    System.IO.Directory.Delete(folder, true);
                }
            }
        }

        [Fact]
        public void PropertiesChangeTheAliasOfTheDocument()
        {
            // The alias of /7/8 is changed to nokiaphones.
            Assert.Contains("The changes were saved.", Post("cmsdesk/content/properties.aspx?idpath=/7/8", "txtNodeAlias", "nokiaphones", "btnOK", "OK"));

            // The child's path, shown on its own properties page, must now use the parent's new
            // alias.
            Assert.Contains("/products/nokiaphones/Nokia 6230i", desk.Open("cmsdesk/content/properties.aspx?idpath=/7/8/9"));
        }

        [Fact]
        public void ProductsLinkTheDocumentToANewProduct()
        {
            // Checking chkProduct creates a product from the posted fields and links it to the
            // document, and its code is then read back.
            Post("cmsdesk/content/products.aspx?idpath=/7/11", "chkProduct", "on", "txtProductName", "Car charger", "txtProductPrice", "19.9", "txtProductCode", "CC-1", "chkProductIsActive", "on", "btnOK", "OK");

            Assert.Contains("value=\"CC-1\"", desk.Open("cmsdesk/content/products.aspx?idpath=/7/11"));
        }

        [Fact]
        public void SearchAndListingFindDocumentsByName()
        {
            // The search matches part of a document name, so 6230 finds the phone.
            Assert.Contains("Nokia 6230i", Post("cmsdesk/content/Search.aspx", "CMSSearchDialog1$txtSearchFor", "6230", "CMSSearchDialog1$btnSearch", "Go"));

            // The listing's own search filters by name, so Car keeps the charger and drops the
            // other products.
            string listed = Post("cmsdesk/content/listing.aspx?idpath=/7", "txtSearchFor", "Car", "btnSearch", "Search");
            Assert.Contains("Car charger", listed);
            Assert.DoesNotContain(">Nokia<", listed);
        }
    }
}
