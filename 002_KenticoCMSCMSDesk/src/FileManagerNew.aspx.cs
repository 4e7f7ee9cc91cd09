/*
 * Creates either an uploaded file or a new folder inside the folder named by the idpath query
 * parameter, below the root given by Functions.GetFilesPath. Page_Load checks the Create
 * permission on CMS.Files. On the first request it localizes the labels, selects file mode and
 * hides the form when the path lacks the Directory attribute. The radio buttons switch which
 * inputs are enabled, and btnOK_Click does the work for the checked mode, reporting through
 * lblError or lblInfo. A successful create emits a call to the client RefreshTree function, and
 * Cancel emits a call to Cancel with the escaped idpath.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.IO;

using Kentico.DirectoryUtilities;

namespace Kentico.CMS.CMSDesk {
	public class FileManagerNew : System.Web.UI.Page {	

        /// <summary>
        /// File input for file mode; enableNewFolder disables it and enableNewFile enables it.
        /// </summary>
        protected System.Web.UI.HtmlControls.HtmlInputFile upload;
        protected System.Web.UI.WebControls.Label lblHeader;
        protected System.Web.UI.WebControls.Button btnOK;
        protected System.Web.UI.WebControls.Button btnCancel;
        protected System.Web.UI.WebControls.Label lblInfo;
        protected System.Web.UI.WebControls.Label lblFileName;
        /// <summary>
        /// Emptied in Page_Load and then set by RefreshTree or btnCancel_Click during event
        /// handling; each assignment starts a new script, so only the last one set reaches the
        /// response.
        /// </summary>
        protected System.Web.UI.WebControls.Literal ltlScript;
        protected System.Web.UI.WebControls.Label lblFolderName;
        protected System.Web.UI.WebControls.TextBox txtFolderName;
        protected System.Web.UI.WebControls.RadioButton radFile;
        protected System.Web.UI.WebControls.RadioButton radFolder;
        protected System.Web.UI.WebControls.Label lblError;
        protected System.Web.UI.WebControls.Panel pnlForm;
        private object designerPlaceholderDeclaration;

        #region "Web Form Designer generated code"

		/// <summary>
		/// Wires the Load event, both button clicks and both radio buttons' CheckedChanged events.
		/// </summary>
		[System.Diagnostics.DebuggerStepThrough()] private void InitializeComponent() {    
			this.Load += new System.EventHandler(this.Page_Load);
			this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
			this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
			this.radFolder.CheckedChanged += new System.EventHandler(this.radFolder_CheckedChanged);
			this.radFile.CheckedChanged += new System.EventHandler(this.radFile_CheckedChanged);
		}
	
		private void Page_Init(object sender, System.EventArgs e) {
			InitializeComponent();
		}
		#endregion

		protected void Page_Load(object sender, System.EventArgs e) {
			string AbsolutePath = null;
            FileInfo fi = null;

            // The permission check comes first, so no labels are filled and no path is examined
            // for a user without Create rights.
            if (!Functions.IsAuthorizedPerResource("CMS.Files", "Create")) 
            {
                Functions.RedirectToAccessDenied("CMS.Files", "Create");
                return;
            }

            
            // Localization and the directory check run only on the first request; on postbacks the
            // labels and enabled states come back from view state.
            if (!this.Page.IsPostBack) 
            {
                // Localized text
                this.lblHeader.Text = ResMan.GetString("FileManagerNew.Header");
                this.lblFileName.Text = ResMan.GetString("FileManagerNew.FileName");
                this.btnOK.Text = ResMan.GetString("FileManagerNew.OK");
                this.btnCancel.Text = ResMan.GetString("FileManagerNew.Cancel");
                this.radFile.Text = ResMan.GetString("FileManagerNew.CreateFile");
                this.radFolder.Text = ResMan.GetString("FileManagerNew.CreateFolder");                
                this.lblFolderName.Text = ResMan.GetString("FileManagerNew.FolderName");

                // Starts in file mode, with the file input enabled and the folder name box
                // disabled.
                this.enableNewFile();

                AbsolutePath = Request.QueryString["idpath"] + "";
                // Forward slashes in idpath become backslashes before the path is appended to the
                // files root; for example, /images/logos becomes \images\logos.
                fi = new FileInfo(Functions.GetFilesPath() + Microsoft.VisualBasic.Strings.Replace(AbsolutePath + "", @"/", @"\"));

                // FileAttributes is a flag set, so the Directory bit is masked out and compared on
                // its own.
                if ((fi.Attributes & FileAttributes.Directory) != FileAttributes.Directory) 
                {
                    lblError.Text = ResMan.GetString("FileManagerNew.ErrorCreateOnlyInFolder");
                    pnlForm.Visible = false;
                    return;
                }
            }                             

            // Runs on every request that gets this far, so messages and scripts from the previous
            // postback are wiped before the event handlers set new ones.
            this.lblInfo.Text = "";
            this.lblError.Text = "";
            this.ltlScript.Text = "";
		}


		/// <summary>
		/// Reads idpath again from the query string and branches on radFile. File mode saves the
		/// posted upload, and folder mode creates a directory. Each rejection sets lblError and
		/// returns before anything is written.
		/// </summary>
		protected void btnOK_Click(object sender, System.EventArgs e)
        {
            string FilePath;
            string AbsolutePath;

            // Get the current folder path
            AbsolutePath = Request.QueryString["idpath"] + "";

            if (radFile.Checked)
            {
                // New file
                if((upload.Value + "").Trim() == "")
                {
                    this.lblError.Text = ResMan.GetString("FileManagerNew.ErrorNoFileSpecified");
                    return;
                }
        
                // new file
                if (upload.PostedFile !=null)
                {
                    // The root path "/" already ends in a separator, so only non-root folders get
                    // an extra "/" before the name. For example, idpath /docs with report.pdf
                    // gives the files root followed by /docs/report.pdf. Any ".." in idpath is
                    // removed, and Path.GetFileName drops the directory part of the client-side
                    // name.
                    if (AbsolutePath == "/")
                    {
                        // File goes inside root folder
                        FilePath = Functions.GetFilesPath() + Microsoft.VisualBasic.Strings.Replace(AbsolutePath+"", "..", "") + Path.GetFileName(upload.PostedFile.FileName);
                    }
                    else
                    {
                        // File goes inside any other folder, add / to path
                        FilePath = Functions.GetFilesPath() + Microsoft.VisualBasic.Strings.Replace(AbsolutePath + "", "..", "") + "/" + Path.GetFileName(upload.PostedFile.FileName);
                    }

                    // Files that Functions.IsServerCodeFile reports as server code are refused
                    // before the existence check and the save.
                    if (Functions.IsServerCodeFile(FilePath))
                    {
                        this.lblError.Text = ResMan.GetString("FileManager.ErrorExtensionNotAllowed");
                        return;
                    }

                    // An existing file is never overwritten; the user gets an error instead.
                    if(File.Exists(FilePath))
                    {
                        this.lblError.Text = ResMan.GetString("FileManagerNew.ErrorFileExists");
                        return;
                    }

                    try 
                    {
                        // save new file
                        upload.PostedFile.SaveAs(FilePath);
                        this.lblInfo.Text = ResMan.GetString("FileManagerNew.FileUploaded");  
                        this.RefreshTree();                      
                    }
                    catch (Exception err) 
                    {
                        // The exception message is shown below the localized write error,
                        // separated by a blank line.
                        this.lblError.Text = ResMan.GetString("FileManager.WriteError") + "<br>&nbsp;<br>" + err.Message;
                    }
                }
            } 
            else 
            {
                // New folder
                if ((txtFolderName.Text.Trim() + "") == "") 
                {
                    this.lblError.Text = ResMan.GetString("FileManagerNew.ErrorNoFolderName");
                    return;
                }

                // Unlike the file branch, the whole joined path is converted to backslashes; for
                // example, idpath /docs with folder name New gives the files root followed by
                // \docs\New.
                if (AbsolutePath == "/") 
                {
                    // Folder goes in root
                    FilePath = Microsoft.VisualBasic.Strings.Replace(Functions.GetFilesPath() + Microsoft.VisualBasic.Strings.Replace(AbsolutePath + "", "..", "") + txtFolderName.Text.Trim(), "/", "\\");
                }
                else 
                {
                    // Folder goes in any other folder than root
                    FilePath = Microsoft.VisualBasic.Strings.Replace(Functions.GetFilesPath() + Microsoft.VisualBasic.Strings.Replace(AbsolutePath + "", "..", "") + "\\" + txtFolderName.Text.Trim(), "/", "\\");
                }

                // An existing folder is reported as an error rather than reused.
                if (Directory.Exists(FilePath)) 
                {
                    this.lblError.Text = ResMan.GetString("FileManagerNew.ErrorFolderExists");
                    return;
                }

                // Create new folder
                try 
                {
                    // On success the name box is cleared and the client tree is asked to refresh.
                    DirectoryHelper.CreateDirectory(FilePath);
                    this.lblInfo.Text = ResMan.GetString("FileManagerNew.FolderCreated");

                    // Clear the folder name field
                    txtFolderName.Text = "";
                    this.RefreshTree();
                }
                catch (Exception err)
                {
                    this.lblError.Text = ResMan.GetString("FileManager.WriteError") + "<br>&nbsp;<br>" + err.Message;
                }
            }
        }


		protected void btnCancel_Click(object sender, System.EventArgs e) 
        {
            this.ltlScript.Text = "<script language=\"javascript\">"; 
            // idpath is embedded in a single-quoted JavaScript string. Backslashes are doubled
            // first, so the backslashes added by the later escapes for quotes, angle brackets and
            // line breaks are not doubled again.
            this.ltlScript.Text += "  Cancel('" + (Request.QueryString["idpath"] + "").Replace("\\", "\\\\").Replace("'", "\\'").Replace("\"", "\\\"").Replace("<", "\\x3c").Replace(">", "\\x3e").Replace("\r", "\\r").Replace("\n", "\\n") + "');";
            this.ltlScript.Text += "</script>";
        }


		/// <summary>
		/// Switches the form to folder mode when the folder radio button changes.
		/// </summary>
		protected void radFolder_CheckedChanged(object sender, System.EventArgs e) 
        {
            this.enableNewFolder();
        }


        /// <summary>
        /// Switches the form back to file mode when the file radio button changes.
        /// </summary>
        protected void radFile_CheckedChanged(object sender, System.EventArgs e) 
        {
            this.enableNewFile();   
        }


        /// <summary>
        /// Disables the file label and input and enables the folder name controls; enableNewFile
        /// sets the exact opposite states.
        /// </summary>
        protected void enableNewFolder()
        {
            this.lblFileName.Enabled = false;
            this.upload.Disabled = true;
            this.lblFolderName.Enabled = true;
            this.txtFolderName.Enabled = true;
        }


        protected void enableNewFile()
        {
            this.lblFileName.Enabled = true;
            this.upload.Disabled = false;
            this.lblFolderName.Enabled = false;
            this.txtFolderName.Enabled = false;	
        }


        /// <summary>
        /// Replaces any script already in ltlScript with a call to the client-side RefreshTree
        /// function.
        /// </summary>
        protected void RefreshTree()
        {
            this.ltlScript.Text = "<script language=\"javascript\">"; 
            this.ltlScript.Text += "  RefreshTree();";
            this.ltlScript.Text += "</script>";
        }


		/// <summary>
		/// InitializeComponent runs before base.OnInit, so every handler is attached before the
		/// page raises Init.
		/// </summary>
		override protected void OnInit(EventArgs e)
        {
			InitializeComponent();
			base.OnInit(e);
		}
	}
}
