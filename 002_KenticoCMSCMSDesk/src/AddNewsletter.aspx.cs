/*
 * Lets a user search newsletters by name and subscribe one subscriber, whose ID comes from the
 * query string, to each newsletter picked in a list box. Page_Load checks Read permission, reads
 * the subscriber ID and sets the localized texts. The search button fills the list from a name
 * query. OK checks Modify permission, runs one subscription query per selected item on a single
 * open connection, and then writes a script that closes the window and refreshes the caller.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;

using Kentico.CMS.DataEngine;

namespace Kentico.CMS.CMSDesk
{
    public class AddNewsletter : System.Web.UI.Page
    {
        protected int SubscriberID;

        protected Label lblHeader;
        protected TextBox txtSearch;
        protected Button btnSearch;
        protected ListBox lstItems;
        protected Button btnOK;
        protected Button btnCancel;
        protected Literal ltlScript;

        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
            this.Load += new EventHandler(Page_Load);
            btnSearch.Click += new EventHandler(btnSearch_Click);
            btnOK.Click += new EventHandler(btnOK_Click);
            btnCancel.Click += new EventHandler(btnCancel_Click);
        }

        private void Page_Init(object sender, EventArgs e)
        {
            InitializeComponent();
        }

        protected override void OnInit(EventArgs e)
        {
            InitializeComponent();
            base.OnInit(e);
        }

        private void Page_Load(object sender, EventArgs e)
        {
            // Check Newsletter management
            if (!Functions.IsAuthorizedPerResource("CMS.Newsletter", "Read"))
            {
                Functions.RedirectToAccessDenied("CMS.Newsletter", "Read");
                return;
            }

            // Prefixing "" turns a missing parameter into an empty string, so int.Parse throws a
            // FormatException for an absent or non-numeric ID. The field is not kept between
            // requests, so this line refills it on every postback before the click handlers run.
            SubscriberID = int.Parse("" + Request.QueryString["subscriberid"]);

            lblHeader.Text = ResMan.GetString("AddNewsletter.Header");
            btnSearch.Text = ResMan.GetString("AddNewsletter.SearchButton");
            btnOK.Text = ResMan.GetString("AddNewsletter.OK");
            btnCancel.Text = ResMan.GetString("AddNewsletter.Cancel");
        }

        #region "EventHandlers"

        private void btnSearch_Click(object sender, EventArgs e)
        {
            GeneralConnection conn = new GeneralConnection();
            DataSet ds = null;
            conn.ConnectionString = Functions.GetConnectionString();
            // Single quotes are doubled so the typed text stays inside the N'...' literal. Empty
            // text gives LIKE '%%', which lists every newsletter, sorted by name.
            ds = conn.ExecuteQuery("cms.newsletter.selectlist", null, " NewsletterName LIKE N'%" + txtSearch.Text.Replace("'", "''") + "%' ", "NewsletterName");

            lstItems.DataSource = ds.Tables[0];
            lstItems.DataTextField = "NewsletterName";
            // The item values are the newsletter IDs that btnOK_Click parses back into
            // @NewsletterID.
            lstItems.DataValueField = "NewsletterID";
            lstItems.DataBind();
        }


        private void btnOK_Click(object sender, EventArgs e)
        {
            // Check 'modify' permission
            if (!Functions.IsAuthorizedPerResource("CMS.Newsletter", "Modify"))
            {
                Functions.RedirectToAccessDenied("CMS.Newsletter", "Modify");
                return;
            }

            ListItem item = null;
            GeneralConnection conn = new GeneralConnection();
            // Row 0 holds the subscriber and stays fixed. Row 1 is overwritten for each selected
            // newsletter.
            object[,] parameters = new object[2, 3];


            // Get parameters
            parameters[0, 0] = "@SubscriberID";
            parameters[0, 1] = SubscriberID;

            conn.ConnectionString = Functions.GetConnectionString();
            conn.DataConnection.Open();

            // For each selected item - add new pair
            foreach (ListItem itm in lstItems.Items)
            {
                item = itm;
                if (item.Selected)
                {
                    parameters[1, 0] = "@NewsletterID";
                    // Selecting items with values 3 and 7 runs the query twice, with @NewsletterID
                    // 3 and then 7. If nothing is selected, no query runs and the window still
                    // closes.
                    parameters[1, 1] = int.Parse(item.Value);

                    conn.ExecuteQuery("cms.subscriber.addsubscription", parameters);
                }
            }
            conn.DataConnection.Close();

            CloseWindow();
        }


        private void btnCancel_Click(object sender, EventArgs e)
        {
            CloseWindow();
        }

        #endregion

        #region "Show/Hide Controls"

        private void CloseWindow()
        {
            // The literal renders a script block that calls the client function CloseAndRefresh
            // when the response loads.
            ltlScript.Text = "<script language=\"javascript\">";
            ltlScript.Text += " CloseAndRefresh(); ";
            ltlScript.Text += "</script>";
        }

        #endregion
    }
}
