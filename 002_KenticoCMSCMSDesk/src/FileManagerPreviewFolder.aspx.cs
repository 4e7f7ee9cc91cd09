/*
 * Renders a thumbnail list of the files directly inside the folder named by idpath, after checking
 * Read permission on CMS.Files. GetFileSystemInfos maps idpath under Functions.GetFilesPath and
 * returns an empty array when Functions.IsInFilesPath rejects the result. Page_Load skips
 * directories and writes one table row per file, holding a 50-pixel image and a link. Both point
 * to a URL built from the CMSFilesFolder app setting and idpath.
 */
using System;
using System.Configuration;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.IO;

namespace Kentico.CMS.CMSDesk {
	public class FileManagerPreviewFolder : System.Web.UI.Page {


		protected System.Web.UI.WebControls.Literal ltlPreview;
		private object designerPlaceholderDeclaration;


		#region "Web Form Designer generated code"

		[System.Diagnostics.DebuggerStepThrough()]
		private void InitializeComponent() {    
			this.Load += new System.EventHandler(this.Page_Load);			
		}
	
		private void Page_Init(object sender, System.EventArgs e) {
			InitializeComponent();
		}
		#endregion


		private void Page_Load(object sender, System.EventArgs e) {
			FileSystemInfo [] FileSystemInfoCollection = null;

			string AbsolutePath = Request.QueryString["idpath"] + "";
			int i=0;
			string FilePath = null;

			if (!Functions.IsAuthorizedPerResource("CMS.Files", "Read")) 
			{
				Functions.RedirectToAccessDenied("CMS.Files", "Read");
				return;
			}

			FileSystemInfoCollection = GetFileSystemInfos(AbsolutePath); 
			ltlPreview.Text = "<table>"; 

			// Walks the array from its lower to its upper bound; for an empty array the upper
			// bound is -1, so the loop does not run and an empty table is written.
			for (i = FileSystemInfoCollection.GetLowerBound(0); i <= FileSystemInfoCollection.GetUpperBound(0); i++) 
			{
				if ((FileSystemInfoCollection[i].Attributes & FileAttributes.Directory) != FileAttributes.Directory) 
				{
					// For the root, the file name follows CMSFilesFolder directly; otherwise
					// idpath is inserted as given between two slashes.
					if (AbsolutePath == "/") 
					{
						FilePath = ConfigurationSettings.AppSettings["CMSFilesFolder"] + "/" + FileSystemInfoCollection[i].Name;
					}
					else 
					{
						FilePath = ConfigurationSettings.AppSettings["CMSFilesFolder"] + "/" + AbsolutePath + "/" + FileSystemInfoCollection[i].Name;
					}

						ltlPreview.Text += "<tr valign=\"middle\"><td><table class=\"PreviewImageBorder\"><tr valign=\"middle\"><td align=\"center\"><img width=\"50px\" height=\"50\" src=\"" + FilePath + "\" align=\"center\"></td></tr></table></td><td><a href=\"" + FilePath + "\"> " + FileSystemInfoCollection[i].Name + "</a></td></tr>";
				}
			}

			ltlPreview.Text += "</table>";
		}
		
		
		/// <summary>
		/// Turns slashes into backslashes and appends the result to the files root. It lists both
		/// files and folders, so callers must filter out directories themselves.
		/// </summary>
		protected FileSystemInfo[] GetFileSystemInfos(string relativePath) 
        {
			string FilePath = null;
			DirectoryInfo di = null;

			FilePath = Functions.GetFilesPath() + Microsoft.VisualBasic.Strings.Replace(relativePath + "", "/", "\\");
			if (!Functions.IsInFilesPath(FilePath))
			{
				return new FileSystemInfo[0];
			}
			di = new DirectoryInfo(FilePath);
			return di.GetFileSystemInfos();
		}


		override protected void OnInit(EventArgs e) {
			InitializeComponent();
			base.OnInit(e);
		}
	}
}
