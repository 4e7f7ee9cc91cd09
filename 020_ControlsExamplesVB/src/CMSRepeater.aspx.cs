/*
 * Counts the repeater's data rows by reading the count of its DataView source each time an item is
 * bound and keeping it in a field.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

namespace ControlsExamplesVB
{
	/// <summary>
	/// Summary description for CMSRepeater.
	/// </summary>
	public partial class CMSRepeater : System.Web.UI.Page
	{
		protected Int32 itemsCount;
		protected Kentico.CMS.CMSControls.CMSRepeater CMSRepeater1;

		private void Page_Load(object sender, EventArgs e)
		{
		}

		private void Page_Prerender(object sender, EventArgs e)
		{
		}

		private void CMSRepeater1_ItemDataBound(object Sender, RepeaterItemEventArgs e)
		{
			// Every bound item writes the same total; throws InvalidCastException if DataSource is
			// not a DataView.
			itemsCount = ((DataView)CMSRepeater1.DataSource).Count;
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
			this.PreRender += new System.EventHandler(this.Page_Prerender);
			this.CMSRepeater1.ItemDataBound += new RepeaterItemEventHandler(this.CMSRepeater1_ItemDataBound);
		}
		#endregion
	}
}
