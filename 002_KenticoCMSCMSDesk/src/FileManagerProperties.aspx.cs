/*
 * Shows the name, last modification time, size and type of the file or folder named by idpath,
 * after checking Read permission on CMS.Files. The path is mapped under Functions.GetFilesPath
 * with slashes turned into backslashes, and a single FileInfo supplies every value. A folder gets
 * the localized not-available text in place of a size.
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

namespace Kentico.CMS.CMSDesk 
{
	public class FileManagerProperties : System.Web.UI.Page 
	{	        

        protected System.Web.UI.WebControls.Label lblHeader;
        protected System.Web.UI.WebControls.Label lblFileName;
        protected System.Web.UI.WebControls.Label lblFileLastModified;
        protected System.Web.UI.WebControls.Label lblFileNameValue;
        protected System.Web.UI.WebControls.Label lblFileLastModifiedValue;
        protected System.Web.UI.WebControls.Label lblFileSize;
        protected System.Web.UI.WebControls.Label lblFileSizeValue;
        protected System.Web.UI.WebControls.Label lblType;
        protected System.Web.UI.WebControls.Label lblTypeValue;
        protected System.Web.UI.WebControls.Label lblPath;
        protected System.Web.UI.WebControls.Label lblPathValue;
        private object designerPlaceholderDeclaration;

        #region "Web Form Designer generated code"

		[System.Diagnostics.DebuggerStepThrough()] private void InitializeComponent() {    
			this.Load += new System.EventHandler(this.Page_Load);			
		}
	
		private void Page_Init(object sender, System.EventArgs e) {
			InitializeComponent();
		}
		#endregion

		private void Page_Load(object sender, System.EventArgs e) {
            // Returns right after redirecting, so nothing is localized or read from disk without
            // Read rights.
            if (!Functions.IsAuthorizedPerResource("CMS.Files", "Read")) 
            {
                Functions.RedirectToAccessDenied("CMS.Files", "Read");
                return;
            }

            // Localized text
            this.lblHeader.Text = ResMan.GetString("FileManagerProperties.Header");
            this.lblFileName.Text = ResMan.GetString("FileManagerProperties.FileName");
            this.lblFileLastModified.Text = ResMan.GetString("FileManagerProperties.FileLastModified");
            this.lblFileSize.Text = ResMan.GetString("FileManagerProperties.FileSize");
            this.lblType.Text = ResMan.GetString("FileManagerProperties.Type");
            this.lblPath.Text = ResMan.GetString("FileManagerProperties.Path");

            string AbsolutePath = Request.QueryString["idpath"] + "";
            FileInfo fi = null;

            // FileInfo is used even for folders; only its name, write time and attributes are read
            // before the type is known.
            fi = new FileInfo(Functions.GetFilesPath() + Microsoft.VisualBasic.Strings.Replace(AbsolutePath + "", "/", "\\"));
            // HtmlEncode keeps characters such as angle brackets in the name from being read as
            // markup.
            this.lblFileNameValue.Text = HttpUtility.HtmlEncode(fi.Name);
            // Formatted with the server's current culture settings.
            this.lblFileLastModifiedValue.Text = fi.LastWriteTime.ToString();

            // Length is read only for non-directories, since FileInfo.Length throws for a
            // directory path.
            if ((fi.Attributes & FileAttributes.Directory) != FileAttributes.Directory) 
            {
                // Size is shown in bytes with a B suffix; for example, a 2048-byte file shows 2048
                // B.
                this.lblFileSizeValue.Text = fi.Length + " B";
                this.lblTypeValue.Text = ResMan.GetString("FileManagerProperties.Type.File");
            }
            else 
            {
                this.lblFileSizeValue.Text = ResMan.GetString("FileManagerProperties.SizeNA");
                this.lblTypeValue.Text = ResMan.GetString("FileManagerProperties.Type.Folder");
            }

            // Shows idpath exactly as it arrived in the query string.
            this.lblPathValue.Text = AbsolutePath;
		}


		override protected void OnInit(EventArgs e)
        {
			InitializeComponent();
			base.OnInit(e);
		}
	}
}
