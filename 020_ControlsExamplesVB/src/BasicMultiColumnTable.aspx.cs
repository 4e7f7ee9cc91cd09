/*
 * Selects cms.product documents through TreeProvider, gives the first table of the result to a
 * multi-column table control, and passes a string grid that pairs labels with field names.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

using Kentico.CMS.TreeEngine;

namespace ControlsExamplesVB
{
	/// <summary>
	/// Summary description for BasicMultiColumnTable.
	/// </summary>
	public class BasicMultiColumnTable : System.Web.UI.Page
	{
		protected Kentico.CMS.CMSControls.BasicMultiColumnTable BasicMultiColumnTable1;

		private void Page_Load(object sender, EventArgs e)
		{
			TreeProvider tree = new TreeProvider();
			// One row per field, with the label in column 0 and the field name in column 1; only
			// the price row fills columns 2 and 3, so those cells stay null in the other rows.
			string[,] tableParams = new string[3,4];
			DataSet data = null;
			data = tree.SelectNodes("/%", TreePathTypeEnum.AliasPath, "cms.product", "", "ProductName");
			BasicMultiColumnTable1.DataSource = data.Tables[0];
			tableParams[0,0] = "Product:";
			tableParams[0,1] = "ProductName";
			tableParams[1,0] = "Description:";
			tableParams[1,1] = "ProductDescription";
			tableParams[2,0] = "Price:";
			tableParams[2,1] = "ProductPrice";
			tableParams[2,2] = "USD {%ProductPrice%}";
			tableParams[2,3] = "N/A";
			BasicMultiColumnTable1.TableParams = tableParams;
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
