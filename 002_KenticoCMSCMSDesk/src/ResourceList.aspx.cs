/*
 * Lists resources for users with Read rights on CMS.MetaDesigner, and deletes one when a user with
 * Delete rights confirms. On the first request, DisplayResources gives the grid a connection and
 * the CMS.Resource.selectlist query name; postbacks skip that call. Each data row's delete button
 * gets a client confirmation and the delete hint as its tooltip. DeleteItem runs the delete query
 * for the row's ID and emits a Reload() call.
 */
using System;
using System.Data;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

using Kentico.CMS.CMSControls;
using Kentico.CMS.DataEngine;
using Kentico.CMS.TreeEngine;
using Kentico.CMS.MetadataEngine;

namespace Kentico.CMS.CMSDesk
{
    public class ResourceList : Page
    {
        #region "Variables"

        /// <summary>
        /// Hint texts filled in Page_Load; deleteHint must be set before rows are bound, since each
        /// row's tooltip copies it.
        /// </summary>
        protected string editHint = "";
        protected string deleteHint = "";

        protected QueryDataGrid QueryDataGrid1;
        protected Literal ltlConfirmScript;
        protected Label lblHeader;
        protected Literal ltlScript;

        #endregion

        #region "Page events"

        private void Page_Init(object sender, EventArgs e)
        {
            this.InitializeComponent();
        }

        private void Page_Load(object sender, EventArgs e)
        {
            if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Read"))
            {
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Read");
                return;
            }
            // Set texts
            this.editHint = ResMan.GetString("ResourceList.EditHint");
            this.deleteHint = ResMan.GetString("ResourceList.DeleteHint");
            // Headers are set by column index, so the grid's columns must stay in the order
            // action, display name, code name.
            this.QueryDataGrid1.Columns[0].HeaderText = ResMan.GetString("ResourceList.Action");
            this.QueryDataGrid1.Columns[1].HeaderText = ResMan.GetString("ResourceList.ResourceDisplayName");
            this.QueryDataGrid1.Columns[2].HeaderText = ResMan.GetString("ResourceList.ResourceName");

            // A hidden input with id confirmationText carries the localized confirmation message
            // into the rendered page.
            this.ltlConfirmScript.Text = "<input type=\"hidden\" id=\"confirmationText\" value=\"" + ResMan.GetString("ResourceList.ConfirmDelete") + "\">";

            this.lblHeader.Text = ResMan.GetString("ResourceList.Header");

            // Display the resource list from DB
            if (!Page.IsPostBack)
            {
                // Only the first request assigns the grid's connection and query; postbacks do not
                // call this again.
                this.DisplayResources();
            }
        }

        #endregion
        
        #region "Event handling"

        public void DeleteItem(object sender, DataGridCommandEventArgs e)
        {
            if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Delete"))
            {
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Delete");
                return;
            }
            
            // CommandArgument must be the row's integer resource ID; Int32.Parse throws on empty
            // or non-numeric text.
            int resourceID = Int32.Parse(Convert.ToString(e.CommandArgument));

            // A fresh connection is built for the delete, and its connection string is set before
            // the query runs.
            GeneralConnection cn = new GeneralConnection();
            String[,] parameters = new String[1, 3];
            parameters[0, 0] = "@ID";
            parameters[0, 1] = resourceID.ToString();
            
            cn.ConnectionString = Functions.GetConnectionString();
            cn.ExecuteQuery("CMS.Resource.Delete", parameters);
            // Instead of redirecting, the page emits a script that calls Reload() in the browser.
            this.ltlScript.Text = "<script language=\"javascript\">";
            this.ltlScript.Text += " Reload(); ";
            this.ltlScript.Text += "</script>";
        }

        private void DisplayResources()
        {
            GeneralConnection cn = new GeneralConnection();
            cn.ConnectionString = Functions.GetConnectionString();
            // The grid is handed a connection and the name of the list query rather than a ready
            // data set.
            this.QueryDataGrid1.GeneralConnection = cn;
            this.QueryDataGrid1.QueryName = "CMS.Resource.selectlist";
        }

        private void dtg_ItemDataBound(object sender, DataGridItemEventArgs e)
        {
            ImageButton btn = null;
            // Header, footer and other non-data rows are skipped, since only Item and
            // AlternatingItem rows hold btnDelete.
            if(
                e.Item.ItemType == ListItemType.Item ||
                e.Item.ItemType == ListItemType.AlternatingItem
                )
            {
                btn = (ImageButton)e.Item.Cells[0].FindControl("btnDelete");
                // Returning ConfirmDelete()'s result lets the browser cancel the postback when the
                // user declines.
                btn.Attributes.Add("OnClick", "return ConfirmDelete();");
                btn.Attributes.Add("title", this.deleteHint);
            }
        }

        #endregion

        #region "Web Form Designer generated code"

        /// <summary>
        /// InitializeComponent runs before base.OnInit, so the Load and ItemDataBound handlers are
        /// attached before those events fire.
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            this.InitializeComponent();
            base.OnInit(e);
        }

        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
            this.Load += new EventHandler(this.Page_Load);
            this.QueryDataGrid1.ItemDataBound += new DataGridItemEventHandler(this.dtg_ItemDataBound);
        }

        #endregion
    }
}
