/*
 * Configures a document comparison control: a label and field grid for its table, the document
 * class to select, the column shown in its drop-down list, and CSS classes for the inner
 * multi-column table.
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
	/// Summary description for CMSDocumentComparison.
	/// </summary>
	public class CMSDocumentComparison : System.Web.UI.Page
	{
		protected Kentico.CMS.CMSControls.CMSDocumentComparison CMSDocumentComparison1;

		private void Page_Load(object sender, EventArgs e)
		{
			// Sized 4 by 4 but only rows 0 to 2 are filled, so row 3 stays null, as do columns 2
			// and 3 outside the price row.
			string[,] tableParams = new string[4,4];
			tableParams[0,0] = "Product:";
			tableParams[0,1] = "ProductName";
			tableParams[1,0] = "Description:";
			tableParams[1,1] = "ProductDescription";
			tableParams[2,0] = "Price:";
			tableParams[2,1] = "ProductPrice";
			tableParams[2,2] = "USD {%ProductPrice%}";
			tableParams[2,3] = "N/A";
			CMSDocumentComparison1.TableParams = tableParams;
			CMSDocumentComparison1.SelectNodesClassName = "cms.product";
			CMSDocumentComparison1.DropDownListColumn = "ProductName";
			// Styles the first row and first column cells of the nested table.
			CMSDocumentComparison1.BasicMultiColumnTable.TableFirstRowCellCSSClass = "MulticolumnTableFirstRow";
			CMSDocumentComparison1.BasicMultiColumnTable.TableFirstColumnCellCssClass = "MulticolumnTableFirstColumnCell";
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
