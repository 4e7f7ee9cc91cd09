/*
 * Code-behind for the page listing documents checked out by the current user. On each load it
 * fills the header label and the grid's four column headers from resource strings. It then passes
 * the current user's ID, as text, to the grid as its where condition.
 */
using System;
using System.Data;
using System.Web;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

using Kentico.CMS.CMSControls;

namespace Kentico.CMS.CMSDesk
{
    public class ListCheckedOutByMe : System.Web.UI.Page
    {
		protected Label lblHeader;
		protected QueryDataGrid QueryDataGrid1;

		private object designerPlaceholderDeclaration;

		[System.Diagnostics.DebuggerStepThrough]
		private void InitializeComponent() 
		{
			this.Load += new System.EventHandler(this.Page_Load);
		}


		/// <summary>
		/// Registers Page_Load on the Load event before calling the base OnInit, so the label and
		/// grid setup runs on every request, postbacks included.
		/// </summary>
		protected override void OnInit(EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}


        #region "Private methods"
        private void Page_Init(object sender, System.EventArgs e) 
		{
			InitializeComponent();
		}


		private void Page_Load(object sender, System.EventArgs e) 
		{
			lblHeader.Text = ResMan.GetString("ListCheckedOutByMe.Header");
			
			QueryDataGrid1.Columns[0].HeaderText = ResMan.GetString("ListMyDocuments.NodeName");
			QueryDataGrid1.Columns[1].HeaderText = ResMan.GetString("ListMyDocuments.Type");
			QueryDataGrid1.Columns[2].HeaderText = ResMan.GetString("ListCheckedOutByMe.CheckedOutWhen");
			QueryDataGrid1.Columns[3].HeaderText = ResMan.GetString("ListMyDocuments.StepDisplayName");

			QueryDataGrid1.WhereCondition = Functions.GetUserID().ToString();

		}
        #endregion
    }
}
