/*
 * Lets a user with the right permissions view and overwrite one stylesheet file as plain text. On
 * the first request Page_Load fills the text box with the whole file, and btnOK_Click writes the
 * box back over that file. Both methods get the path from getCSSFilePath, so reading and writing
 * use the same file.
 */
using System;
using System.IO;
using System.Configuration;

namespace Kentico.CMS.CMSDesk
{
    public partial class CSSStylesEdit : System.Web.UI.Page 
    {
        protected System.Web.UI.WebControls.Label lblHeader;
        protected System.Web.UI.WebControls.Label lblError;
        protected System.Web.UI.WebControls.Label lblInfo;
        protected System.Web.UI.WebControls.Button btnOK;

        protected System.Web.UI.WebControls.TextBox txtStyles;

        protected System.Web.UI.WebControls.Literal ltlScript;

        #region "Page events"

        private void InitializeComponent()
        {
            this.Load += new System.EventHandler(this.Page_Load);
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
        }


        private void Page_Init(object sender, System.EventArgs e)
        {
            InitializeComponent();
        }


        private void Page_Load(object sender, System.EventArgs e)
        {
            // Permission is checked on every request, postbacks included, before the file is
            // touched.
            if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Read"))
            {
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Read");
                return;
            }

            // Only the first request reads the file; on postback the text box keeps the text the
            // user submitted.
            if (!this.Page.IsPostBack)
            {
                lblError.Text = "";
                lblError.Visible = false;
                lblInfo.Text = "";
                lblInfo.Visible = false;
                lblHeader.Text = ResMan.GetString("CSSStylesEdit.Header");
                btnOK.Text = ResMan.GetString("CSSStylesEdit.OK");
                
                TextReader tr = null;
                try
                {
                    // A missing file is not an error: the box stays empty and a later save creates
                    // the file. Any other read failure shows its message and disables OK.
                    tr = new StreamReader(getCSSFilePath());
                    txtStyles.Text = tr.ReadToEnd();
                }
                catch (FileNotFoundException)
                {
                }
                catch (Exception ex)
                {
                    lblError.Text = ex.Message;
                    lblError.Visible = true;
                    btnOK.Enabled = false;
                }
                finally
                {
                    if (tr != null)
                    {
                        tr.Close();
                    }
                }              
            }
        }


        /// <summary>
        /// Gets CSS file path
        /// </summary>
        private string getCSSFilePath()
        {
            string path = null;
            // Appending "" turns a missing key (null) into "", so an absent or empty setting both
            // fall back to ~/main.css.
            if (ConfigurationSettings.AppSettings["CMSCSSVirtualPath"] + "" == "")
            {
                path = MapPath("~/main.css");
            }
            else
            {
                path = MapPath(ConfigurationSettings.AppSettings["CMSCSSVirtualPath"]);
            }
            return path;
        }


        private void btnOK_Click(object sender, System.EventArgs e)
        {
            if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Modify"))
            {
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Modify");
                return;
            }

            TextWriter tw = null;
            try
            {
                // StreamWriter creates the file or truncates it, so the box replaces the whole
                // content. If writing throws, the saved message below is never shown.
                tw = new StreamWriter(getCSSFilePath());
                tw.Write(txtStyles.Text);
            }
            finally
            {
                if (tw != null)
                {
                    tw.Close();
                }
            }                   
            
            lblInfo.Text = ResMan.GetString("CSSStylesEdit.ChangesSaved");
            lblInfo.Visible = true;            
        }
        
        #endregion

        protected override void OnInit(EventArgs e)
        {
            InitializeComponent();
            base.OnInit(e);
        }
    }
}
