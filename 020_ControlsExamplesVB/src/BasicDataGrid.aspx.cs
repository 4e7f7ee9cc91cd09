/*
 * Loads every row of the content_product table into a DataSet on each page load and hands the
 * whole DataSet to the grid control as its data source.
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
	/// Summary description for BasicDataGrid.
	/// </summary>
	public partial class BasicDataGrid : System.Web.UI.Page
	{
		protected Kentico.CMS.CMSControls.BasicDataGrid BasicDataGrid1;

		private void Page_Load(object sender, EventArgs e)
		{
			SqlConnection MyConnection =new SqlConnection();
            // If the CMSConnectionString key is missing, the connection string stays empty and
            // Fill below throws.
            MyConnection.ConnectionString = ConfigurationSettings.AppSettings["CMSConnectionString"];
			SqlDataAdapter MyDataAdapter = new SqlDataAdapter("select * from content_product", MyConnection);
			DataSet MyDataSet =new DataSet();
			// Fill opens the closed connection and closes it again when done, so no explicit Open
			// or Close is needed.
			MyDataAdapter.Fill(MyDataSet);
			BasicDataGrid1.DataSource =MyDataSet;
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
