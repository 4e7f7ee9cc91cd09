/*
 * Shows the newsletters one subscriber, whose ID comes from the query string, is subscribed to, in
 * a query-driven data grid. Each row has a delete image button that asks for confirmation on the
 * client before posting back. DeleteItem then removes the subscription and redirects to the same
 * URL to reload the list. An add button passes the subscriber ID to the client function
 * AddNewsletter, and OK writes a script that calls GoBack. The grid is configured on every
 * request, so it is ready before postback events run.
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
using Kentico.CMS.CMSControls;

namespace Kentico.CMS.CMSDesk
{
    public class EditNewsletters : System.Web.UI.Page
    {
        protected int SubscriberID;
        protected string deleteHint;

        protected Label lblNewslettersHeader;
        protected Literal ltlButtonAddNewsletter;
        protected ImageButton btnDelete;
        protected Literal ltlConfirmScript;
        protected Label lblHeader;
        protected QueryDataGrid QueryDataGrid1;
        protected Button btnOK;
        protected Literal ltlScript;

        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
            this.Load += new EventHandler(Page_Load);
            QueryDataGrid1.ItemDataBound += new DataGridItemEventHandler(dtg_ItemDataBound);
            btnOK.Click += new EventHandler(btnOK_Click);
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

            // A missing or non-numeric parameter makes int.Parse throw, because "" + null is an
            // empty string.
            SubscriberID = int.Parse("" + Request.QueryString["subscriberid"]);

            // Stored in a field because dtg_ItemDataBound uses it as the tooltip of each row's
            // delete button.
            deleteHint = ResMan.GetString("EditNewsletters.DeleteHint");
            // Renders a hidden input with id confirmationText that holds the localized
            // confirmation message for client-side use.
            ltlConfirmScript.Text = "<input type=\"hidden\" id=\"confirmationText\" value=\"" + ResMan.GetString("EditNewsletters.ConfirmDelete") + "\">";

            lblHeader.Text = ResMan.GetString("EditNewsletters.Header");
            ltlButtonAddNewsletter.Text = "<input type=\"button\" value=\"" + ResMan.GetString("EditNewsletters.AddNewsletter") + "\" class=\"FormButton\" onclick=\"javascript:AddNewsletter('" + SubscriberID + "');\">";
            btnOK.Text = ResMan.GetString("EditNewsletters.OK");

            // Column 0 is the delete column, and dtg_ItemDataBound looks for btnDelete in cell 0.
            QueryDataGrid1.Columns[0].HeaderText = ResMan.GetString("EditNewsletters.Delete");
            QueryDataGrid1.Columns[1].HeaderText = ResMan.GetString("EditNewsletters.Newsletter");

            // Runs on postbacks too, so the grid has its connection, query and filter before
            // DeleteItem handles a command.
            DisplayNewsletters();

            if (!Page.IsPostBack)
            {
                // Get subscriber object
                DataClass subscriberObj = new DataClass("cms.subscriber", SubscriberID, Functions.GetTreeProvider().Connection);

                string email = "";
                // If the subscriber is not found, email stays empty and the {%email%} placeholder
                // is removed.
                if (!subscriberObj.IsEmpty())
                {
                    email = "<b>" + HttpUtility.HtmlEncode(Convert.ToString(subscriberObj.GetValue("SubscriberEmail"))) + "</b>";
                }

                lblNewslettersHeader.Text = ResMan.GetString("EditNewsletters.Description").Replace("{%email%}", email);
            }
        }


        public void DeleteItem(object sender, DataGridCommandEventArgs e)
        {
            // Check 'modify' permission
            if (!Functions.IsAuthorizedPerResource("CMS.Newsletter", "Modify"))
            {
                Functions.RedirectToAccessDenied("CMS.Newsletter", "Modify");
                return;
            }

            // The command argument is the newsletter ID of the clicked row.
            int itemId = int.Parse(Convert.ToString(e.CommandArgument));
            GeneralConnection conn = new GeneralConnection();
            object[,] parameters = new object[2, 3];

            // Get parameters
            parameters[0, 0] = "@SubscriberID";
            parameters[0, 1] = SubscriberID;
            parameters[1, 0] = "@NewsletterID";
            parameters[1, 1] = itemId;

            conn.ConnectionString = Functions.GetConnectionString();

            // Delete subscriber pair
            conn.ExecuteQuery("cms.subscriber.removesubscription", parameters);

            // Redirecting to the same URL reloads the grid without the removed row and drops the
            // postback.
            Response.Redirect(Page.Request.Url.ToString());
        }


        private void DisplayNewsletters()
        {
            GeneralConnection conn = new GeneralConnection();
            conn.ConnectionString = Functions.GetConnectionString();
            QueryDataGrid1.GeneralConnection = conn;
            QueryDataGrid1.QueryName = "cms.subscriber.getnewsletters";
            // The ID is an int, so only digits and an optional minus sign reach the quoted filter.
            QueryDataGrid1.WhereCondition = " SubscriberID = '" + SubscriberID + "' ";
        }

        private void dtg_ItemDataBound(object sender, DataGridItemEventArgs e)
        {
            ImageButton button1 = null;
            // Only data rows get the button setup. Header and footer rows are skipped.
            if ((e.Item.ItemType == ListItemType.Item) | (e.Item.ItemType == ListItemType.AlternatingItem))
            {
                button1 = (ImageButton)e.Item.Cells[0].FindControl("btnDelete");
                // When ConfirmDelete returns false, the click is cancelled and no postback
                // happens.
                button1.Attributes.Add("OnClick", "return ConfirmDelete();");
                button1.Attributes.Add("title", deleteHint);
            }
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            GoBack();
        }

        private void GoBack()
        {
            ltlScript.Text = "<script language=\"javascript\">";
            ltlScript.Text += " GoBack(); ";
            ltlScript.Text += "</script>";
        }
    }
}
