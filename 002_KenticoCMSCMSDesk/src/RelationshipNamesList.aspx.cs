/*
 * Lists relationship names in a QueryDataGrid for users with Read rights on CMS.MetaDesigner, and
 * lets users with Delete rights remove one. Page_Load checks access, then fills the localized
 * column headers, hint texts and confirmation text. InitializeComponent, called from OnInit, hooks
 * Page_Load and the row-bound handler. When rows are bound, each data row's delete button gets a
 * confirmation call and the delete hint as its tooltip. DeleteItem runs the delete query for the
 * row's ID and then reloads the page.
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
    /// <summary>
    /// Summary description for RelationshipNamesList.
    /// </summary>
    public class RelationshipNamesList : Page
    {
        #region "Variables"

        /// <summary>
        /// Tooltip texts loaded in Page_Load; deleteHint is copied into each row's delete button as
        /// rows are bound, so it must be set before binding.
        /// </summary>
        protected string editHint = "";
        protected string deleteHint = "";

        protected Label lblHeader;
        protected QueryDataGrid QueryDataGrid1;
        protected Literal ltlConfirmScript;
        protected Literal ltlScript;

        #endregion

        #region "Page events"

        private void Page_Init(object sender, EventArgs e)
        {
            this.InitializeComponent();
        }

        private void Page_Load(object sender, EventArgs e)
        {
            // The access check comes first so that a user without Read rights gets no localized
            // text or grid setup; the return stops the handler after the redirect call.
            if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Read"))
            {
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Read");
                return;
            }
            this.editHint = ResMan.GetString("RelationshipNamesList.EditHint");
            this.deleteHint = ResMan.GetString("RelationshipNamesList.DeleteHint");
            // Headers are set by column index, so the grid's columns must stay in the order
            // action, display name, code name.
            this.QueryDataGrid1.Columns[0].HeaderText = ResMan.GetString("RelationshipNamesList.Action");
            this.QueryDataGrid1.Columns[1].HeaderText = ResMan.GetString("RelationshipNamesList.RelationshipDisplayName");
            this.QueryDataGrid1.Columns[2].HeaderText = ResMan.GetString("RelationshipNamesList.RelationshipName");

            // A hidden input with id confirmationText carries the localized confirmation message
            // into the rendered page.
            this.ltlConfirmScript.Text = "<input type=\"hidden\" id=\"confirmationText\" value=\"" + ResMan.GetString("RelationshipNamesList.ConfirmDelete") + "\">";

            this.lblHeader.Text = ResMan.GetString("RelationshipNamesList.Header");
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
            // CommandArgument must hold the row's integer ID; Int32.Parse throws on empty or
            // non-numeric text.
            int relationshipID = Int32.Parse(Convert.ToString(e.CommandArgument));

            GeneralConnection cn = Functions.GetTreeProvider().Connection;
            // Parameter row 0 holds the name in column 0 and the value as text in column 1; column
            // 2 is left null.
            String[,] parameters = new String[1, 3];
            parameters[0, 0] = "@ID";
            parameters[0, 1] = relationshipID.ToString();

            
            cn.ConnectionString = Functions.GetConnectionString();
            cn.ExecuteQuery("CMS.RelationshipName.Delete", parameters);
            // Requesting the same URL again rebuilds the grid without the deleted row.
            Response.Redirect(this.Page.Request.Url.ToString());
        }

        private void dtg_ItemDataBound(object sender, DataGridItemEventArgs e)
        {
            ImageButton btn = null;
            // Only data rows carry a delete button; header, footer and other row types are
            // skipped, since FindControl would find nothing there.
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
