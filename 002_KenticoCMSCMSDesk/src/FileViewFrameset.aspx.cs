/*
 * Decides what the file viewer frameset shows for the item named by the idpath query value, after
 * requiring Read permission on CMS.Files. Page_Load checks that item on disk under the files path.
 * A folder is shown through FileManagerPreviewFolder.aspx with the same idpath, and a file through
 * its own URL under the CMSFilesFolder setting. The chosen address is stored in path, path-encoded
 * for use as a URL, and in encodedPath, fully URL-encoded for use as a query-string value.
 */
using System;
using System.Configuration;
using System.IO;
using System.Web;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using Microsoft.VisualBasic;

namespace Kentico.CMS.CMSDesk
{
    public class FileViewFrameset : System.Web.UI.Page
    {
        protected string path = null;
        protected string idpath = null;
        protected string encodedPath = null;

        #region "Web Form Designer generated code "
        private object designerPlaceholderDeclaration;

        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent()
        {
            this.Load += new System.EventHandler(this.Page_Load);

        }

        private void Page_Init(object sender, System.EventArgs e)
        {
            //Required by the Web Form Designer
            InitializeComponent();
        }

        protected override void OnInit(System.EventArgs e)
        {
            InitializeComponent();
            base.OnInit(e);
        }

        #endregion

        private void Page_Load(object sender, System.EventArgs e)
        {
            FileInfo fil = null;

            if (!Functions.IsAuthorizedPerResource("CMS.Files", "Read"))
            {
                Functions.RedirectToAccessDenied("CMS.Files", "Read");
                // Returning here leaves path and encodedPath null for a denied request.
                return;
            }

            idpath = "" + Request.QueryString["idpath"] + "";

            fil = new System.IO.FileInfo(Functions.GetFilesPath() + Strings.Replace("" + this.idpath + "", "/", "\\", 1, -1, 0));
            if ((fil.Attributes & FileAttributes.Directory) == FileAttributes.Directory)
            {
                encodedPath = Server.UrlEncode("FileManagerPreviewFolder.aspx?idpath=" + idpath);
                path = "FileManagerPreviewFolder.aspx?idpath=" + idpath;
            }
            else
            {
                // Plain concatenation: with CMSFilesFolder "/cms/files" and idpath "/img/a.gif",
                // the address is "/cms/files/img/a.gif".
                encodedPath = Server.UrlEncode(ConfigurationSettings.AppSettings["CMSFilesFolder"] + "" + Request.QueryString["idpath"]);
                path = ConfigurationSettings.AppSettings["CMSFilesFolder"] + "" + Request.QueryString["idpath"];
            }
            // UrlPathEncode escapes only the part before '?', so the folder address keeps a
            // working query string.
            path = HttpUtility.UrlPathEncode(path);
        }

    }

}
