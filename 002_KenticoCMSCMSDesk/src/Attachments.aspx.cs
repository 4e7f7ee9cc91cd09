/*
 * Lists, uploads, renames and deletes file attachments stored as "cms.file" nodes under the
 * document named by the idpath query string, and builds script calls that paste an attachment into
 * an editor. Page_Load finds the document and fills the shared fields tree, idpath, folderDiskPath
 * and imgPath. The grid and button handlers run after Load on a postback and rely on those fields.
 * Each handler that writes data first checks a permission and redirects if it is denied. Upload
 * and delete then call UpdateArticle to save a new document version. Renaming keeps the chosen
 * node path in ViewState between the Edit and Update postbacks.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.IO;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.Text;
using System.Configuration;

using Microsoft.VisualBasic;

using Kentico.CMS.TreeEngine;
using TreeNode = Kentico.CMS.TreeEngine.TreeNode;

namespace Kentico.CMS.CMSDesk
{
    public class Attachments : System.Web.UI.Page
    {
        #region "Variables"

        /// <summary>
        /// Document alias path with the culture removed; it is used only to build imgPath.
        /// </summary>
        protected string aliasPath;
        /// <summary>
        /// URL prefix for attachments, always ending in "/" so that a file name can be appended
        /// directly.
        /// </summary>
        protected string imgPath;
        /// <summary>
        /// Raw idpath query value identifying the owning document; every permission check and
        /// document lookup on this page uses it.
        /// </summary>
        protected string idpath;

        protected System.Web.UI.WebControls.Literal ltlConfirmScript;

        protected System.Web.UI.WebControls.Button btnSave;
        protected System.Web.UI.HtmlControls.HtmlInputFile upload;

        /// <summary>
        /// Disk folder built from the document's full alias path plus "/temp"; file names are
        /// joined to it with a backslash.
        /// </summary>
        protected string folderDiskPath;

        protected System.Web.UI.WebControls.Panel pnlFiles;
        /// <summary>
        /// Set in Page_Load and shared by the grid handlers, btnSave_Click and UpdateArticle.
        /// </summary>
        protected TreeProvider tree;

        protected System.Web.UI.WebControls.Label lblHeader;
        protected System.Web.UI.WebControls.Label lblInfo;
        protected System.Web.UI.WebControls.Label lblError;
        protected System.Web.UI.WebControls.Label lblUpload;
        /// <summary>
        /// Headers of columns 0 to 2 are set in Page_Load; the text of cell 3 in each row is the
        /// attachment's node path, which Delete and Edit read.
        /// </summary>
        protected Kentico.CMS.CMSControls.CMSDataGrid CMSDataGrid1;


        #endregion

        #region "Web Form Designer generated code"

        //Required by the Web Form Designer.
        private object designerPlaceholderDeclaration;

        /// <summary>
        /// ItemCommand fires for every grid command, so CMSDataGrid1_Delete also receives Edit,
        /// Update and Cancel and has to filter by command name; two handlers are attached to
        /// ItemDataBound.
        /// </summary>
        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent()
        {
            this.Load += new System.EventHandler(this.Page_Load);
            this.CMSDataGrid1.ItemDataBound += new DataGridItemEventHandler(dtg_ItemDataBound);
            this.CMSDataGrid1.ItemCommand += new DataGridCommandEventHandler(this.CMSDataGrid1_Delete);
            this.CMSDataGrid1.EditCommand += new DataGridCommandEventHandler(this.CMSDataGrid1_Edit);
            this.CMSDataGrid1.UpdateCommand += new DataGridCommandEventHandler(this.CMSDataGrid1_Update);
            this.CMSDataGrid1.CancelCommand += new DataGridCommandEventHandler(this.CMSDataGrid1_Cancel);
            this.btnSave.Click += new System.EventHandler(this.btnSave_Click);
            this.CMSDataGrid1.ItemDataBound += new DataGridItemEventHandler(this.cmsdatagrid1_binditem);
        }

        private void Page_Init(object sender, System.EventArgs e)
        {
            //CODEGEN: This method call is required by the Web Form Designer
            //Do not modify it using the code editor.
            InitializeComponent();
        }

        #endregion

        #region "Page events"

        private void Page_Load(object sender, System.EventArgs e)
        {
            //Header
            this.lblHeader.Text = ResMan.GetString("Attachments.Header");

            // If the record is in insert mode do not show message 
            if (Request.QueryString["mode"] + "" == "insert")
            {
                // Hides pnlFiles and returns before tree, folderDiskPath and imgPath are set.
                this.pnlFiles.Visible = false;
                this.lblError.Text = ResMan.GetString("Attachments.SaveDocumentFirst");
                return;
            }

            // Check permissions for each document
            this.idpath = Request.QueryString["idpath"] + "";
            // Because the bitwise | is used, both checks always run; access is granted if either
            // node-level Read on idpath or resource-level CMS.Content Read holds.
            if (!(Functions.IsAuthorizedPerNode(this.idpath, TreePathTypeEnum.Single, NodePermissionsEnum.Read) | Functions.IsAuthorizedPerResource("CMS.Content", "Read")))
            {
                Functions.RedirectToAccessDenied(idpath, "Read attachment (attachments.aspx)");
                return;
            }
            
            // Both branches put exactly one "/" before "%": idpath "/1/5" and "/1/5/" both give
            // "/1/5/%".
            if (this.idpath.EndsWith("/"))
            {
                CMSDataGrid1.SelectNodesPath = this.idpath + "%";
            }
            else
            {
                CMSDataGrid1.SelectNodesPath = this.idpath + "/%";
            }                     
            
            CMSDataGrid1.Columns[0].HeaderText = ResMan.GetString("Attachments.GridPreview");
            CMSDataGrid1.Columns[1].HeaderText = ResMan.GetString("Attachments.GridSelect");
            CMSDataGrid1.Columns[2].HeaderText = ResMan.GetString("Attachments.Delete");

            //Buttond
            this.btnSave.Text = ResMan.GetString("Attachments.btnSave");

            // Confirmation script
            ltlConfirmScript.Text = "<input type=\"hidden\" id=\"confirmationText\" value=\"" + ResMan.GetString("Attachments.ConfirmDelete") + "\">";

            //Labels
            this.lblUpload.Text = ResMan.GetString("Attachments.Upload");
            // Cleared on every request, so an error appears only on the postback whose handler
            // sets it.
            this.lblError.Text = "";

            // Get paths
            this.tree = Functions.GetTreeProvider();

            TreeNode node = this.tree.SelectSingleNode(this.idpath, TreePathTypeEnum.Single);

            // The culture-stripped path feeds only the URL prefix; the disk folder on the next
            // statement is built from the raw alias path with "/temp" appended.
            this.aliasPath = Functions.RemoveCultureFromAliasPath(Convert.ToString(node.GetValue("aliaspath")));

            // Ensure the directory & path
            this.folderDiskPath = Functions.GetFileFolderPath(Convert.ToString(node.GetValue("aliaspath")) + "/temp");

            imgPath = ResolveUrl(Functions.AddWebApplicationPath(aliasPath));

            // Example: "/app/news" becomes "/app/news/", so GetFileScript and GetImageTag can
            // append "a.jpg" and get "/app/news/a.jpg".
            if (!imgPath.EndsWith("/"))
            {
                imgPath += "/";
            }
        }

        #endregion


        #region "DataGrid events"

        private void dtg_ItemDataBound(object sender, DataGridItemEventArgs e)
        {
        }

        /// <summary>
        /// Refuses to delete while the file name appears in the document's article text. Otherwise
        /// it removes the disk file and the node, then saves a new document version.
        /// </summary>
        public void CMSDataGrid1_Delete(object sender, System.Web.UI.WebControls.DataGridCommandEventArgs e)
        {
            // Only respond to "Delete" events
            if (e.CommandName != "Delete")
            {
                return;
            }

            // Check "delete" permission
            if (!(Functions.IsAuthorizedPerNode(this.idpath, TreePathTypeEnum.Single, NodePermissionsEnum.Delete) | Functions.IsAuthorizedPerResource("CMS.Content", "Delete")))
            {
                Functions.RedirectToAccessDenied(idpath, "Delete attachment (attachments.aspx)");
                return;
            }

            // Cell 3 holds the attachment's node path, which is looked up as a cms.file node.
            TableCell cell = e.Item.Cells[3];
            string path = cell.Text;

            TreeNode node = this.tree.SelectSingleNode(path, TreePathTypeEnum.Single, "cms.file");

            string fileName = Convert.ToString(node.GetValue("FileName"));

            string fileDiskPath = this.folderDiskPath + "\\" + fileName;

            string articleText = "";
            string oldArticleText = "";

            TreeNode docNode = this.tree.SelectSingleNode(this.idpath, TreePathTypeEnum.Single);
            // Lowercased so that the binary InStr searches below match regardless of letter case
            // when the file name is lowercased too.
            articleText = Convert.ToString(docNode.GetValue("ArticleText")).ToLower();

            // Get the checked out version if CheckedOutVersionHistoryID is not null
            if (docNode.GetValue("CheckedOutVersionHistoryID") != null)
            {
                // When the document is checked out, the text of the checked-out version is
                // searched as well; otherwise oldArticleText stays "", and InStr on an empty
                // string returns 0.
                VersionManager vm = new VersionManager(this.tree);
                docNode = vm.GetVersion(Convert.ToInt32(docNode.GetValue("CheckedOutVersionHistoryID")));
                oldArticleText = Convert.ToString(docNode.GetValue("ArticleText")).ToLower();
            }

            // InStr returns a 1-based position, or 0 when nothing is found. For "My File.pdf", the
            // searches cover "my file.pdf" and "my%20file.pdf" in both texts, and any hit blocks
            // the delete.
            if (Strings.InStr(articleText, fileName.ToLower(), CompareMethod.Binary) > 0 | Strings.InStr(oldArticleText, fileName.ToLower(), CompareMethod.Binary) > 0 | Strings.InStr(articleText, fileName.ToLower().Replace(" ", "%20"), CompareMethod.Binary) > 0 | Strings.InStr(oldArticleText, fileName.ToLower().Replace(" ", "%20"), CompareMethod.Binary) > 0)
            {
                this.lblError.Text = ResMan.GetString("Attachments.ErrorAttachmentUsed");
                return;
            }

            // The node is deleted even when its disk file is already missing.
            if (System.IO.File.Exists(fileDiskPath))
            {
                System.IO.File.Delete(fileDiskPath);
            }

            node.Delete();

            // Passing 0 leaves LastAttachmentID unchanged, so the counter never goes down and
            // later uploads keep numbering from the stored value.
            UpdateArticle(0);

        }

        /// <summary>
        /// Puts the clicked row into edit mode and saves its node path in ViewState, because the
        /// Update postback reads the path from there.
        /// </summary>
        public void CMSDataGrid1_Edit(object sender, System.Web.UI.WebControls.DataGridCommandEventArgs e)
        {
            // Check "modify" permission
            if (!(Functions.IsAuthorizedPerNode(this.idpath, TreePathTypeEnum.Single, NodePermissionsEnum.Modify) | Functions.IsAuthorizedPerResource("CMS.Content", "Modify")))
            {
                Functions.RedirectToAccessDenied(idpath, "Modify attachment (attachments.aspx)");
                return;
            }

            this.CMSDataGrid1.EditItemIndex = e.Item.ItemIndex;
            ViewState["selectedIdPath"] = e.Item.Cells[3].Text;

        }

        /// <summary>
        /// Renames the file on disk and in the node. The new name is the text box value plus the
        /// fixed extension label, and the handler refuses an empty name or an existing target.
        /// </summary>
        private void CMSDataGrid1_Update(object source, DataGridCommandEventArgs e)
        {
            // Check "modify" permission
            if (!(Functions.IsAuthorizedPerNode(this.idpath, TreePathTypeEnum.Single, NodePermissionsEnum.Modify) | Functions.IsAuthorizedPerResource("CMS.Content", "Modify")))
            {
                Functions.RedirectToAccessDenied(idpath, "Modify attachment (attachments.aspx)");
                return;
            }

            TextBox txtFileName = (TextBox)e.Item.FindControl("txtFileName");
            Label lblFileExtension = (Label)e.Item.FindControl("lblFileExtension");

            // Comes from ViewState, where CMSDataGrid1_Edit stored it on the earlier postback.
            string path = Convert.ToString(this.ViewState["selectedIdPath"]).Trim();

            string oldFileName = null;

            TreeNode fileNode = this.tree.SelectSingleNode(path, TreePathTypeEnum.Single, "cms.file");

            oldFileName = Convert.ToString(fileNode.GetValue("FileName"));

            if (txtFileName == null)
            {
                return;
            }

            if (txtFileName.Text.Trim() + "" == "")
            {
                this.lblError.Text = ResMan.GetString("Attachments.ErrorEmptyFileName");
                return;
            }

            // Path.GetFileName drops any directory part: "report" + ".pdf" gives "report.pdf", and
            // "sub\\report" + ".pdf" also gives "report.pdf".
            string fileName = Path.GetFileName(txtFileName.Text.Trim() + lblFileExtension.Text.Trim());

            string newFilePath = this.folderDiskPath + "\\" + fileName;
            string oldFilePath = this.folderDiskPath + "\\" + oldFileName;

            // An existing file is never overwritten. Keeping the same name is also refused,
            // because the old file exists at that path.
            if (System.IO.File.Exists(newFilePath))
            {
                this.lblError.Text = ResMan.GetString("Attachments.ErrorFileAlreadyExists");
                return;
            }

            // The disk file is moved before the node's FileName is updated.
            System.IO.File.Move(oldFilePath, newFilePath);

            fileNode.SetValue("FileName", fileName);
            fileNode.Update();

            // -1 leaves edit mode for every row.
            this.CMSDataGrid1.EditItemIndex = -1;
        }

        private void CMSDataGrid1_Cancel(object source, DataGridCommandEventArgs e)
        {
            // Leaves edit mode without saving anything.
            this.CMSDataGrid1.EditItemIndex = -1;
        }

        #endregion

        #region "General events"

        /// <summary>
        /// Uploads a file. It numbers the file with the incremented LastAttachmentID, checks the
        /// extension against configuration, saves the file to disk and inserts a cms.file node
        /// holding its bytes under the document.
        /// </summary>
        private void btnSave_Click(object sender, System.EventArgs e)
        {
            // Check "create" permission
            if (!(Functions.IsAuthorizedPerNode(this.idpath, TreePathTypeEnum.Single, NodePermissionsEnum.Create) | Functions.IsAuthorizedPerResource("CMS.Content", "Create")))
            {
                Functions.RedirectToAccessDenied(idpath, "Create attachment (attachments.aspx)");
                return;
            }

            // Save the image & update path and dimensions
            if (this.upload.PostedFile != null && this.upload.PostedFile.FileName.Trim() + "" != "")
            {
                byte[] data = null;
                string fileName = null;

                // Get only the file namme                
                fileName = this.upload.PostedFile.FileName.Split("\\".ToCharArray())[this.upload.PostedFile.FileName.Split("\\".ToCharArray()).GetUpperBound(0)].Trim();

                // Get the document
                TreeNode docNode = this.tree.SelectSingleNode(this.idpath, TreePathTypeEnum.Single);

                // Get the checked out version if CheckedOutVersionHistoryID is not null
                if (docNode.GetValue("CheckedOutVersionHistoryID") != null)
                {
                    VersionManager vm = new VersionManager(this.tree);
                    docNode = vm.GetVersion(Convert.ToInt32(docNode.GetValue("CheckedOutVersionHistoryID")));
                }

                // Get last attachment ID
                int lastAttachmentID = 0;
                // A missing counter counts as 0, so the first upload is numbered 1.
                if (docNode.GetValue("LastAttachmentID") == null)
                {
                    lastAttachmentID = 0;
                }
                else
                {
                    lastAttachmentID = Convert.ToInt32(docNode.GetValue("LastAttachmentID"));
                }
                lastAttachmentID = lastAttachmentID + 1;

                // The new counter value is saved into a document version at this point, before the
                // extension check and the disk write below.
                UpdateArticle(lastAttachmentID);

                // Right("0000" + 7, 4) takes "00007" to "0007", so "photo.jpg" becomes
                // "photo-0007.jpg"; above 9999 only the last four digits remain, so 12345 gives
                // "2345".
                fileName = Path.GetFileNameWithoutExtension(fileName) + "-" + Strings.Right("0000" + lastAttachmentID, 4) + Path.GetExtension(fileName);

                string diskPath = null;
                // Avoids a doubled separator when the folder path already ends in a backslash.
                if (this.folderDiskPath.EndsWith("\\"))
                {
                    diskPath = this.folderDiskPath + fileName;
                }
                else
                {
                    diskPath = this.folderDiskPath + "\\" + fileName;
                }

                // Taken from the posted name with its leading dot removed, so ".JPG" becomes
                // "JPG".
                string extension = Path.GetExtension(this.upload.PostedFile.FileName);

                // Check the extension
                if (extension.StartsWith("."))
                {
                    extension = extension.Substring(1);
                }

                // Checked only when the setting exists and is not empty. Wrapping both sides in
                // ";" makes only whole entries match: with "jpg;png", "png" passes and "pn" is
                // rejected.
                if ((ConfigurationSettings.AppSettings["CMSAllowedFileExtensions"] != null) && (ConfigurationSettings.AppSettings["CMSAllowedFileExtensions"] + "" != "") && (Strings.InStr(";" + ConfigurationSettings.AppSettings["CMSAllowedFileExtensions"].ToLower() + ";", ";" + extension.ToLower() + ";", CompareMethod.Binary) == 0))
                {
                    this.lblError.Text = ResMan.GetString("Attachments.ErrorExtensionNotAllowed");
                    return;
                }

                // Ensure base directory exists and save the file to disk path
                Functions.EnsureDiskPath(diskPath, System.Web.HttpContext.Current.Server.MapPath("~/."));

                // The bytes are read into an array for FileBinary; SaveAs separately writes the
                // copy on disk.
                data = new byte[this.upload.PostedFile.ContentLength];
                this.upload.PostedFile.InputStream.Read(data, 0, this.upload.PostedFile.ContentLength);

                this.upload.PostedFile.SaveAs(diskPath);

                TreeNode node = new TreeNode("cms.file", this.tree);

                node.SetValue("NodeName", fileName);
                node.SetValue("FileName", fileName);
                node.SetValue("FileExtension", extension);
                node.SetValue("FileSize", this.upload.PostedFile.ContentLength);
                node.SetValue("FileMimeType", this.upload.PostedFile.ContentType);
                node.SetValue("FileBinary", data);

                // The new node is inserted as a child of the idpath document.
                node.Insert(this.idpath, TreePathTypeEnum.Single);
            }
        }
        #endregion

        #region "Cms datagrid events"

        protected void cmsdatagrid1_binditem(object sender, DataGridItemEventArgs e)
        {
            // Only data rows carry deleteButton; header and footer rows are skipped. When the
            // onclick handler returns false, the browser cancels the postback.
            if (e.Item.ItemType == ListItemType.Item | e.Item.ItemType == ListItemType.AlternatingItem)
            {
                // Add js confirmation
                ((LinkButton)e.Item.FindControl("deleteButton")).Attributes.Add("onclick", "return ConfirmDelete();");
                ((LinkButton)e.Item.FindControl("deleteButton")).Text = ResMan.GetString("Attachments.Delete");
            }
        }

        #endregion

        #region "Other functions"

        /// <summary>
        /// Image extensions give a PasteImage call and all other files give a PasteLink call that
        /// uses the file name as its text. Each value passes through EncodeScriptString before it
        /// goes between the double quotes.
        /// </summary>
        protected string GetFileScript(string fileName)
        {
            string result = "";
            // Example: "Pic.PNG" yields ";.png;", which is found; a name with no extension yields
            // ";;", which is not found, so it becomes a link.
            if (Strings.InStr(";.gif;.jpg;.jpeg;.png;.bmp;", ";" + Path.GetExtension(fileName).ToLower() + ";", CompareMethod.Binary) > 0)
            {
                result = "PasteImage(\"" + EncodeScriptString(Request.QueryString["ftbName"]) + "\", \"" + EncodeScriptString(imgPath + fileName) + "\");";
            }
            else
            {
                result = "PasteLink(\"" + EncodeScriptString(Request.QueryString["ftbName"]) + "\", \"" + EncodeScriptString(imgPath + fileName) + "\", \"" + EncodeScriptString(fileName) + "\");";
            }
            return result;
        }

        private static string EncodeScriptString(string value)
        {
            if (value == null)
            {
                return "";
            }
            StringBuilder sb = new StringBuilder(value.Length);
            foreach (char c in value)
            {
                if (Char.IsLetterOrDigit(c) || c == ' ' || c == '_' || c == '-' || c == '.')
                {
                    sb.Append(c);
                }
                else
                {
                    sb.Append("\\u" + ((int)c).ToString("x4"));
                }
            }
            return sb.ToString();
        }

        /// <summary>
        /// Returns a 50 by 50 img tag for image extensions and a non-breaking space for other
        /// files.
        /// </summary>
        protected string GetImageTag(string fileName)
        {
            string result = "";
            if (Strings.InStr(";.gif;.jpg;.jpeg;.png;.bmp;", ";" + Path.GetExtension(fileName).ToLower() + ";", CompareMethod.Binary) > 0)
            {
                result = "PasteImage(\"" + EncodeScriptString(Request.QueryString["ftbName"]) + "\", \"" + EncodeScriptString(imgPath + fileName) + "\");";
                result = "<img width=\"50\" height=\"50\" src=\"" + imgPath + fileName + "\">";
            }
            else
            {
                result = "&nbsp;";
            }
            return result;
        }

        /// <summary>
        /// Saves the document as a new version inside a transaction, using the checked-out version
        /// as the base when one exists. It copies the checkout fields from the live record and sets
        /// LastAttachmentID only when the argument is not 0.
        /// </summary>
        protected void UpdateArticle(int lastAttachmentId)
        {
            // USE VERSIONING - Update document articletext
            VersionManager vm = new VersionManager(this.tree);
            TreeNode emptyNode = null;

            emptyNode = this.tree.SelectSingleNode(this.idpath, TreePathTypeEnum.Single);

            // longNode keeps the live record, because emptyNode is replaced by the version below.
            TreeNode longNode = emptyNode;

            // Convert.ToInt32 turns a null ID into 0; if no version comes back, the live record is
            // saved instead.
            emptyNode = vm.GetVersion(Convert.ToInt32(emptyNode.GetValue("CheckedOutVersionHistoryID")));

            if (emptyNode == null)
            {
                emptyNode = longNode;
            }

            try
            {
                // Open the connection
                this.tree.Connection.DataConnection.Open();
                this.tree.Connection.DataConnection.BeginTransaction();

                // When the setting is exactly "false", the save is wrapped in a checkout and
                // checkin of the node.
                if (ConfigurationSettings.AppSettings["CMSUseCheckinCheckout"] == "false")
                {
                    vm.CheckOut(Convert.ToInt32(emptyNode.GetValue("NodeID")), "");
                }

                // The checkout fields come from the live record, so the saved version carries the
                // document's current checkout state.
                emptyNode.SetValue("CheckedOutByUserID", longNode.GetValue("CheckedOutByUserID"));
                emptyNode.SetValue("CheckedOutWhen", longNode.GetValue("CheckedOutWhen"));
                emptyNode.SetValue("CheckedOutVersionHistoryID", longNode.GetValue("CheckedOutVersionHistoryID"));

                // 0 is the value the delete path passes to mean "leave the counter as it is".
                if (lastAttachmentId != 0)
                {
                    emptyNode.SetValue("LastAttachmentID", lastAttachmentId);
                }
                vm.SaveVersion(emptyNode);

                if (ConfigurationSettings.AppSettings["CMSUseCheckinCheckout"] == "false")
                {
                    vm.CheckIn(Convert.ToInt32(emptyNode.GetValue("NodeID")), "", "");
                }

                this.tree.Connection.DataConnection.CommitTransaction();
                this.tree.Connection.DataConnection.Close();

            }
            catch (Exception ex)
            {
                // Rolls back and closes the connection before the exception is rethrown to the
                // caller.
                this.tree.Connection.DataConnection.RollbackTransaction();
                this.tree.Connection.DataConnection.Close();

                // Handle excpetion
                throw ex;
            }
        }

        #endregion

        #region "Disable ViewState Methods"

        /// <summary>
        /// Wires the event handlers here, before Load runs.
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            InitializeComponent();
            base.OnInit(e);
        }

        #endregion
    }
}
