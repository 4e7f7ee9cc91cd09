/*
 * Runs the confirmation page for deleting one culture version of a document. Each load finds the
 * node by idpath and culture and sends the user to NewCultureVersion.aspx when that version is
 * missing. It then checks delete and destroy permissions, locks the form when another user has the
 * versioned document checked out, and hides the destroy option where it cannot apply. On the first
 * load only, a return target is stored in ViewState. The buttons do not delete anything
 * themselves: they only write client script into ltlScript.
 */
namespace Kentico.CMS.CMSDesk {
    using System;
    using CMS.TreeEngine;
    using System.Web;
    using System.Web.Security;
    using System.Web.UI;
    using System.Web.UI.HtmlControls;
    using System.Web.UI.WebControls;

    public class Delete : System.Web.UI.Page {
        /// <summary>
        /// Filled in Page_Load on every request, postbacks included, so btnYes_Click can use it
        /// after Load has run.
        /// </summary>
        protected CMS.TreeEngine.TreeNode node = null;
        protected Label lblHeader;
        protected Label lblInfo;
        protected Button btnYes;
        protected CheckBox chkDestroy;
        protected Button btnNo;
        protected Literal ltlScript;
        protected bool usesVersioning = false;

        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent() {
            this.Load += new System.EventHandler(Page_Load);
            btnNo.Click += new System.EventHandler(btnNo_Click);
            btnYes.Click += new System.EventHandler(btnYes_Click);
        }

        private void Page_Init(object sender, System.EventArgs e) {
            InitializeComponent();
        }

        protected override void OnInit(System.EventArgs e) {
            InitializeComponent();
            base.OnInit(e);
        }

        private void Page_Load(object sender, System.EventArgs e) {
            ltlScript.Text = "";
            // Adding "" turns a missing parameter into an empty string instead of null.
            string idPath = "" + Request.QueryString["idpath"] + "";
            string culture = "" + Request.QueryString["culture"] + "";
            TreeProvider tree = Functions.GetTreeProvider();

            // Labels and the return target are set only on the first request; ViewState carries
            // returnback across postbacks.
            if (!this.Page.IsPostBack) {
                // init page controles
                lblHeader.Text = ResMan.GetString("Delete.Header");
                chkDestroy.Text = ResMan.GetString("Delete.Destroy");
                btnYes.Text = ResMan.GetString("Delete.Yes");
                btnNo.Text = ResMan.GetString("Delete.No");

                // return back param
                if (Convert.ToString(Request.QueryString["returnback"]) + "" != "") {
                    // If back URL points to the new document, it means there was an existing document already
                    // -> proceed to the already existing document from the copy/move operation
                    if (Request.UrlReferrer != null && (Microsoft.VisualBasic.Strings.InStr(Request.UrlReferrer.ToString().ToLower(), "edit.aspx") > 0)
                        && Microsoft.VisualBasic.Strings.InStr(Request.UrlReferrer.ToString().ToLower(), "action=insert") > 0) {
                        // A referrer on the insert action of edit.aspx means the document already
                        // existed, so the return target becomes its edit page.
                        this.ViewState["returnback"] = "edit.aspx?idpath=" + HttpUtility.UrlEncode(idPath) + "&culture=" + HttpUtility.UrlEncode(culture);
                    } else {
                        // return to referrer
                        string returnUrl = (Convert.ToString(Request.QueryString["returnurl"]) + "").Trim();
                        // A returnurl parameter is used only when IsLocalUrl accepts it; otherwise
                        // the referrer, if any, is used.
                        if (returnUrl != "" && IsLocalUrl(returnUrl)) {
                            this.ViewState["returnback"] = returnUrl;
                        } else if (Request.UrlReferrer != null) {
                            this.ViewState["returnback"] = Request.UrlReferrer.ToString();
                        }
                    }
                }
            }

            // If the culture is defined overwrite preffered culture which was updated by NewCultureVersion.aspx page
            if (culture + "" != "") {
                // This runs on every request with a non-empty culture, postbacks included, so it
                // replaces the preferred culture that NewCultureVersion.aspx may have set.
                this.Page.Session["CMSPreferredCulture"] = culture;
            }

            // get node for_both
            node = Functions.GetNodeByIDPathAndCulture(idPath, culture);

            // no culture version -> try to create new culture version
            if (node == null) {
                // get default node
                node = tree.SelectSingleNode(idPath, TreePathTypeEnum.IDPath);

                // redirect to NewCultureVersion.aspx page
                Response.Redirect("NewCultureVersion.aspx?idpath=" + HttpUtility.UrlEncode(idPath) + "&aliaspath=" + HttpUtility.UrlEncode(node != null ? Convert.ToString(node.GetValue("aliaspath")) : "") + "&culture=" + HttpUtility.UrlEncode(culture));
                // The aliaspath parameter is empty when even the default node is missing for this
                // idpath.
                return;
            }

            // set idpath
            idPath = Convert.ToString(node.GetValue("idpath"));

            // init main label
            lblInfo.Text = ResMan.GetString("Delete.Info");
            if (node != null) {
                // The node name is HTML-encoded before it is quoted into the label text.
                lblInfo.Text += " \"" + HttpUtility.HtmlEncode(Convert.ToString(node.GetValue("NodeName"))) + "\"?";
            }

            // check permission 
            if (!(Functions.IsAuthorizedPerResource("CMS.Content", "Delete")
                | Functions.IsAuthorizedPerResource("CMS.Content", "Destroy")
                | Functions.IsAuthorizedPerNode(idPath, TreePathTypeEnum.IDPath, NodePermissionsEnum.Delete)
                | Functions.IsAuthorizedPerNode(idPath, TreePathTypeEnum.IDPath, NodePermissionsEnum.Destroy))) {
                // Any one of the four rights is enough to pass. The non-short-circuit | evaluates
                // all four checks.
                Functions.RedirectToAccessDenied(idPath, "Delete (lock.aspx)");
                return;
            }

            // check versioning
            if (Convert.ToBoolean(Functions.GetClassDRValue(Convert.ToInt32(node.GetValue("ClassID")), "UseVersioning"))) {
                // check lock for another user - document is checked out by another user, document cannot be deleted
                if ((node.GetValue("CheckedOutByUserID") != null) && (Convert.ToInt32(node.GetValue("CheckedOutByUserID")) != Functions.GetUserID())) {
                    // A null CheckedOutByUserID means nobody has the document checked out. Only a
                    // different user's checkout disables all three controls.
                    lblInfo.Text = ResMan.GetString("Delete.ErrorDocumentIsCheckedOut");
                    chkDestroy.Enabled = false;
                    btnYes.Enabled = false;
                    btnNo.Enabled = false;
                }
            } else {
                // Hide checkbox destroy for non versioned classes
                chkDestroy.Visible = false;
                // Non-versioned classes never show the destroy checkbox.
                usesVersioning = false;
            }

            // If user has not the permission for destroy - hide destroy option
            if (!(Functions.IsAuthorizedPerResource("CMS.Content", "Destroy")
                | Functions.IsAuthorizedPerNode(idPath, TreePathTypeEnum.IDPath, NodePermissionsEnum.Destroy))) {
                // The checkbox is also hidden on versioned classes when the user lacks destroy
                // rights at both the resource and node level.
                chkDestroy.Visible = false;
            }
        }

        private bool IsLocalUrl(string url) {
            foreach (char c in url) {
                if (c < ' ') {
                    return false;
                }
            }
            if (url.StartsWith("//") || url.StartsWith("/\\") || url.StartsWith("\\")) {
                return false;
            }
            Uri uri;
            if (!Uri.TryCreate(url, UriKind.RelativeOrAbsolute, out uri)) {
                return false;
            }
            if (!uri.IsAbsoluteUri) {
                return true;
            }
            return (uri.Scheme == Uri.UriSchemeHttp || uri.Scheme == Uri.UriSchemeHttps)
                && string.Equals(uri.Host, Request.Url.Host, StringComparison.OrdinalIgnoreCase);
        }

        private void btnNo_Click(object sender, System.EventArgs e) {
            ltlScript.Text = "<script language=\"javascript\">";
            // Going back two entries also skips the postback that produced this script.
            ltlScript.Text += "   history.go(-2);";
            ltlScript.Text += "</script>";
        }

        private void btnYes_Click(object sender, System.EventArgs e) {
            // get parent node ID path
            node.GetParentPath(TreePathTypeEnum.IDPath);

            ltlScript.Text = "<script language=\"javascript\">\r\n";
            // The destroy choice goes to the header frame's DeleteSelectedNode as a lowercase
            // "true" or "false" string, and that script performs the deletion.
            ltlScript.Text += " parent.frames['header'].DeleteSelectedNode('" + chkDestroy.Checked.ToString().ToLower() + "'); \r\n";
            ltlScript.Text += "</script>";
        }
    }
}
