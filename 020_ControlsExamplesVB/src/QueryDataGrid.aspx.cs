/*
 * Declares two query data grids and runs nothing on load.
 */
using System;
using System.ComponentModel;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

namespace ControlsExamplesVB
{
	/// <summary>
	/// Summary description for QueryDataGrid.
	/// </summary>
	public partial class QueryDataGrid : System.Web.UI.Page
	{
		/// <summary>
		/// Set by ASP.NET from markup controls whose IDs match these names; this class configures
		/// neither grid.
		/// </summary>
		protected Kentico.CMS.CMSControls.QueryDataGrid QueryDataGrid1;
		protected Kentico.CMS.CMSControls.QueryDataGrid QueryDataGrid2;

		/// <summary>
		/// Empty, though still wired to Load in InitializeComponent.
		/// </summary>
		private void Page_Load(object sender, EventArgs e)
		{

		}

		#region Web Form Designer generated code
		protected override void OnInit(EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}

		private void InitializeComponent()
		{
			this.Load += new System.EventHandler(this.Page_Load);
		}
		#endregion
	}
}
