/*
 * Reads the user's starting ID path and the optional style and ExpandMode query parameters on page
 * load, and keeps the results in protected fields for the page to render. No document lookup or
 * permission check happens here.
 */
namespace Kentico.CMS.CMSDesk {
    using System;
    using System.Web;
    using System.Web.Security;
    using System.Web.UI;
    using System.Web.UI.HtmlControls;
    using CMS.TreeEngine;

    public class ContentFrameset : System.Web.UI.Page {
        protected string listingIDPath = "";
        protected string style = "";
        protected string detailsUrl = "";

        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent() {
            this.Load += new System.EventHandler(Page_Load);
        }

        private void Page_Init(object sender, System.EventArgs e) {
            InitializeComponent();
        }

        protected override void OnInit(System.EventArgs e) {
            InitializeComponent();
            base.OnInit(e);
        }

        /// <summary>
        /// Any non-blank ExpandMode value loads only the listing with blank.htm as details.
        /// Otherwise the details frame points to viewframeset.aspx with the starting path
        /// URL-encoded, so "/1/5" becomes "%2f1%2f5".
        /// </summary>
        private void Page_Load(object sender, System.EventArgs e) {
            // get users start-path from cookies          
            listingIDPath = Functions.GetUsersStartingPath();

            // get style
            if (Convert.ToString(Request.QueryString["style"]) != null) {
                // A missing parameter comes back as null, which leaves style at its empty default.
                style = Convert.ToString(Request.QueryString["style"]);
            }

            // get details url
            if ((Convert.ToString(Request.QueryString["ExpandMode"])) != null && (Convert.ToString(Request.QueryString["ExpandMode"]).Trim() + "") != "") {
                // If users runs the application in the expand mode, load only listing
                detailsUrl = "blank.htm";
            } else {
                // Use url to viewframeset
                detailsUrl = "viewframeset.aspx?idpath=" + HttpUtility.UrlEncode(listingIDPath);
            }
        }
    }
}
