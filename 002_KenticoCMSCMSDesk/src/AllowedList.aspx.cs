/*
 * Lists the child classes allowed under the parent class named by the "classid" query value. On
 * the first request DisplayAllowed points the QueryDataGrid at a named query, filtered by that
 * parent. Each data row's delete button gets a confirmation handler and a localized tooltip.
 * DeleteItem checks delete permission, removes the parent/child pair and redirects to the same URL
 * so the list is rebuilt from the database.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;

using Kentico.CMS.CMSControls;
using Kentico.CMS.DataEngine;

namespace Kentico.CMS.CMSDesk
{
    public class AllowedList : System.Web.UI.Page
    {
        protected string deleteHint = null;
        protected QueryDataGrid QueryDataGrid1;
        protected Literal ltlConfirmScript;
        protected Label lblHeader;
        protected Literal ltlScript;
        
        private void Page_Load(object sender, System.EventArgs e)
        {
            #region "Security checks"

            // Check view permission
            if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Read"))
            {
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Read");
                return;
            }

            #endregion

            // Localization support
            deleteHint = ResMan.GetString("AllowedList.DeleteHint");

            QueryDataGrid1.Columns[0].HeaderText = ResMan.GetString("AllowedList.Action");
            QueryDataGrid1.Columns[1].HeaderText = ResMan.GetString("AllowedList.ChildClassDisplayName");
            QueryDataGrid1.Columns[2].HeaderText = ResMan.GetString("AllowedList.ChildClassName");
            
            // The localized confirmation text is rendered into a hidden input with id
            // confirmationText, which makes it available to client script on the page.
            ltlConfirmScript.Text = "<input type=\"hidden\" id=\"confirmationText\" value=\"" + ResMan.GetString("AllowedList.ConfirmDelete") + "\">";

            lblHeader.Text = ResMan.GetString("AllowedList.Header");

            // The grid source is set up only on a first GET. After a delete, the redirect produces
            // a fresh GET, so this branch runs again and shows the updated list.
            if (!Page.IsPostBack)
            {
                DisplayAllowed();
            }
        }


        /// <summary>
        /// Handles a grid command whose CommandArgument is the child ClassID of the clicked row.
        /// Nothing in InitializeComponent attaches it.
        /// </summary>
        public void DeleteItem(System.Object sender, System.Web.UI.WebControls.DataGridCommandEventArgs e)
        {
            #region "Security checks"

            // Check delete permission
            if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Delete"))
            {
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Delete");
                return;
            }

            #endregion

            // The argument is turned into a string, then into an int; a non-numeric value throws
            // FormatException before the delete runs.
            int childClassID = int.Parse(Convert.ToString(e.CommandArgument));
            GeneralConnection GC = new GeneralConnection();
            // This parameter array holds strings, so both IDs are passed as text. Row 0 is the
            // child and row 1 is the parent.
            string[,] param = new string[2, 3];

            param[0, 0] = "@ChildClassID";
            param[0, 1] = childClassID.ToString();
            param[1, 0] = "@ParentClassID";
            param[1, 1] = "" + Request.QueryString["classid"];

            GC.ConnectionString = Functions.GetConnectionString();
            // The redirect below follows the delete: reloading the page rebuilds the grid, and a
            // browser refresh then repeats a GET instead of the delete postback.
            GC.ExecuteQuery("CMS.AllowedChildClasses.Delete", param);

            // Reload entire page
            Response.Redirect(Page.Request.Url.ToString());
        }


        private void DisplayAllowed()
        {
            GeneralConnection GC = new GeneralConnection();
          
            GC.ConnectionString = Functions.GetConnectionString();
          
            QueryDataGrid1.GeneralConnection = GC;
            QueryDataGrid1.QueryName = "CMS.AllowedChildClasses.SelectAllowed";
            // Builds the filter as a quoted literal with apostrophes doubled. For example,
            // classid=5 gives " parentclassid = '5'", and a missing value gives " parentclassid =
            // ''".
            QueryDataGrid1.WhereCondition = " parentclassid = '" + ("" + Request.QueryString["classid"]).Replace("'", "''") + "'";
        }

        private void dtg_ItemDataBound(object sender, System.Web.UI.WebControls.DataGridItemEventArgs e)
        {
            ImageButton dltBtn = null;
            // Only data rows are handled; header, footer and pager rows have no btnDelete control,
            // so FindControl would find nothing there.
            if ((e.Item.ItemType == ListItemType.Item) | (e.Item.ItemType == ListItemType.AlternatingItem))
            {
                dltBtn = (ImageButton)e.Item.Cells[0].FindControl("btnDelete");
                // If ConfirmDelete returns false, the browser cancels the click, no postback
                // happens and DeleteItem is not called.
                dltBtn.Attributes.Add("OnClick", "return ConfirmDelete();");
                dltBtn.Attributes.Add("title", deleteHint);
            }
        }

        #region "Web Form Designer generated code"

        private System.Object designerPlaceholderDeclaration;

        private void Page_Init(object sender, System.EventArgs e)
        {
            InitializeComponent();
        }

        protected override void OnInit(System.EventArgs e)
        {
            InitializeComponent();
            base.OnInit(e);
        }

        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
            this.Load += new System.EventHandler(Page_Load);
            this.QueryDataGrid1.ItemDataBound += new System.Web.UI.WebControls.DataGridItemEventHandler(dtg_ItemDataBound);
        }

        #endregion
    }
}
