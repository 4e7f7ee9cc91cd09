/*
 * Reads all phones from MobileStore_Phone into a DataSet for the data list, and stores the
 * configured files folder in a field that the page markup can read.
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
	/// Summary description for BasicDataList.
	/// </summary>
	public partial class BasicDataList : System.Web.UI.Page
	{
		/// <summary>
		/// Value of the CMSFilesFolder app setting, or null if that key is missing; protected so
		/// the markup page, which derives from this class, can use it.
		/// </summary>
		protected string files;
		protected Kentico.CMS.CMSControls.BasicDataList BasicDataList1;
	
		private void Page_Load(object sender, EventArgs e)
		{
			SqlConnection MyConnection =new SqlConnection();
            MyConnection.ConnectionString = ConfigurationSettings.AppSettings["CMSConnectionString"];
			// Sorting happens in SQL, so the list shows phones in PhoneName order.
			SqlDataAdapter MyDataAdapter = new SqlDataAdapter("SELECT * FROM MobileStore_Phone ORDER BY PhoneName", MyConnection);
			DataSet MyDataSet =new DataSet();
			// Fill opens and closes the connection itself.
			MyDataAdapter.Fill(MyDataSet);
			BasicDataList1.DataSource =MyDataSet;
			files = ConfigurationSettings.AppSettings["CMSFilesFolder"];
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
