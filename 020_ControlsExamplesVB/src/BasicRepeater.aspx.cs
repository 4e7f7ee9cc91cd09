/*
 * Loads all content_product rows, sorted by productname in the query, into a DataSet on every page
 * load and gives the whole DataSet to the repeater control.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.Configuration;
using System.Data.SqlClient;

namespace ControlsExamplesVB
{
	/// <summary>
	/// Summary description for BasicRepeater.
	/// </summary>
	public partial class BasicRepeater : System.Web.UI.Page
	{
		protected Kentico.CMS.CMSControls.BasicRepeater BasicRepeater1;

		private void Page_Load(object sender, EventArgs e)
		{
			SqlConnection MyConnection =new SqlConnection();
            // If the CMSConnectionString key is missing, the connection string stays empty and
            // Fill throws.
            MyConnection.ConnectionString = ConfigurationSettings.AppSettings["CMSConnectionString"];
			SqlDataAdapter MyDataAdapter = new SqlDataAdapter("select * from content_product order by productname", MyConnection);
			DataSet MyDataSet =new DataSet();
			// Fill opens and closes the connection itself.
			MyDataAdapter.Fill(MyDataSet);
			BasicRepeater1.DataSource =MyDataSet;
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
