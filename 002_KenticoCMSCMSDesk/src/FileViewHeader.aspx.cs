/*
 * Builds the header of the file viewer: it always sets the localized title, and when the viewer
 * was opened to pick an image and idpath names a file, it renders a clickable "paste" span. The
 * span's onclick script passes the chosen path back to the opener window and closes the popup.
 * Three blocks decide which script is used. Each assigns ltlPaste.Text outright, so a later
 * matching block replaces an earlier one. Every value put into the script goes through ScriptAttr.
 */
using System;
using System.Configuration;
using System.Data;
using System.IO;
using System.Web;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using Microsoft.VisualBasic;

namespace Kentico.CMS.CMSDesk
{
    public class FileViewHeader : System.Web.UI.Page
    {
        protected System.Web.UI.WebControls.Label lblHeader;
        protected System.Web.UI.WebControls.Literal ltlPaste;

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
            lblHeader.Text = ResMan.GetString("FileViewHeader.Header");

            // The single & does not short-circuit, so IsFile reads the disk even when the style
            // does not match.
            if (Strings.LCase("" + Request.QueryString["style"] + "") == "selectimage" & IsFile())
            {
                ltlPaste.Text = "<span onclick=\"top.window.opener.FTB_InsertText('" + ScriptAttr(Request.QueryString["ftbName"]) + "'";
                ltlPaste.Text += ", '<img src=\\'" + ScriptAttr(HttpUtility.HtmlEncode("" + Request.QueryString["path"]).Replace("'", "&#39;")) + "\\'>');top.window.close();\" style=\"cursor:hand;position:absolute;left:220px;top:0px;font-size:14px;font-weight:\"><img src=\"../design/buttons/yes.gif\"><u style=\"color:blue\">" + ResMan.GetString("FileViewHeader.PasteImage") + "</u></span>";
            }

            if (Strings.LCase("" + Request.QueryString["style"] + "") == "selectpicturepath" & IsFile())
            {
                string IDPathControl = "";
                string imageControl = "";
                // ftbName carries two comma-separated element ids, for example
                // "txtPath,imgPreview": first the field that gets the path, then the preview
                // image.
                IDPathControl = "" + Request.QueryString["ftbName"].Split(',')[0];
                imageControl = "" + Request.QueryString["ftbName"].Split(',')[1];

                ltlPaste.Text = "<span onclick=\"";
                // The path is cut down to what follows the files folder: with path
                // "/files/img/a.gif" (16 chars) and CMSFilesFolder "/files" (6), Right keeps 10
                // chars, "/img/a.gif".
                ltlPaste.Text += "top.window.opener.document.getElementById('" + ScriptAttr(IDPathControl) + "').value = '" + ScriptAttr(Strings.Right("" + Request.QueryString["path"], Strings.Len("" + Request.QueryString["path"]) - Strings.Len(ConfigurationSettings.AppSettings["CMSFilesFolder"]))) + "';";
                // The preview image is optional; it is updated and made visible only if the opener
                // has it.
                ltlPaste.Text += "if (top.window.opener.document.getElementById('" + ScriptAttr(imageControl) + "') != null) {";
                ltlPaste.Text += "top.window.opener.document.getElementById('" + ScriptAttr(imageControl) + "').src = '" + ScriptAttr(Request.QueryString["path"]) + "';";
                ltlPaste.Text += "top.window.opener.document.getElementById('" + ScriptAttr(imageControl) + "').style.display = 'block';}";
                ltlPaste.Text += "top.window.close();\" style=\"cursor:hand;position:absolute;left:220px;top:0px;font-size:14px;font-weight:\"><img src=\"../design/buttons/yes.gif\"><u style=\"color:blue\">" + ResMan.GetString("FileViewHeader.PasteImage") + "</u></span>";
            }

            // ======== Paste function for other editor
            if ((ConfigurationSettings.AppSettings["CMSWysiwygEditor"] + "").ToLower().Trim() != "freetextbox" && ("" + Request.QueryString["style"] + "").ToLower().Trim() == "selectimage" & IsFile())
            {
                ltlPaste.Text = "<span onclick=\"window.top.opener.SetUrl('" + ScriptAttr(Request.QueryString["path"]) + "');window.top.close();window.top.opener.focus();\" style=\"cursor:hand;position:absolute;left:220px;top:0px;font-size:14px;font-weight:\"><img src=\"../design/buttons/yes.gif\"><u style=\"color:blue\">" + ResMan.GetString("FileViewHeader.PasteImage") + "</u></span>";
            }

        }


        private string ScriptAttr(string value)
        {
            // Backslashes are doubled first so the ones added later for quotes and line breaks are
            // not doubled again. HtmlEncode then protects the double-quoted onclick attribute. For
            // example, O'B\x becomes O\'B\\x, and null becomes "".
            return HttpUtility.HtmlEncode(("" + value).Replace("\\", "\\\\").Replace("'", "\\'").Replace("\r", "\\r").Replace("\n", "\\n"));
        }

        private bool IsFile()
        {
            string idpath = null;
            FileInfo fil = null;

            idpath = "" + Request.QueryString["idpath"] + "";

            fil = new System.IO.FileInfo(Functions.GetFilesPath() + Strings.Replace("" + idpath + "", "/", "\\", 1, -1, 0));
            if ((fil.Attributes & FileAttributes.Directory) == FileAttributes.Directory)
            {
                return false;
            }
            else
            {
                return true;
            }
        }

    }
}
