using System;
using System.ComponentModel;
using System.Data;
using System.Text;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Kentico.CMS.CMSControls
{
	/// <summary>
	/// Table that shows the data rows side by side, one column per row. TableParams gives the table
	/// rows: [i, 0] caption in the first column, [i, 1] column name, [i, 2] optional format with
	/// macros such as "USD {%ProductPrice%}", [i, 3] optional text for an empty value.
	/// </summary>
	[ToolboxData("<{0}:BasicMultiColumnTable runat=server></{0}:BasicMultiColumnTable>")]
	public class BasicMultiColumnTable : WebControl
	{
		#region "Variables"

		private DataTable mDataSource = null;
		private string[,] mTableParams = null;

		#endregion


		#region "Properties"

		/// <summary>
		/// Data rows to be shown, one column each.
		/// </summary>
		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public DataTable DataSource
		{
			get
			{
				return mDataSource;
			}
			set
			{
				mDataSource = value;
			}
		}


		/// <summary>
		/// Table rows: [i, 0] caption, [i, 1] column name, [i, 2] format with macros, [i, 3] text for an empty value.
		/// </summary>
		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public string[,] TableParams
		{
			get
			{
				return mTableParams;
			}
			set
			{
				mTableParams = value;
			}
		}


		/// <summary>
		/// CSS class of the cells of the first table row.
		/// </summary>
		[Category("Appearance"), DefaultValue(""), Description("CSS class of the cells of the first table row.")]
		public string TableFirstRowCellCSSClass
		{
			get
			{
				return Convert.ToString(ViewState["TableFirstRowCellCSSClass"]) + "";
			}
			set
			{
				ViewState["TableFirstRowCellCSSClass"] = value;
			}
		}


		/// <summary>
		/// CSS class of the cells of the first table column (the captions).
		/// </summary>
		[Category("Appearance"), DefaultValue(""), Description("CSS class of the cells of the first table column.")]
		public string TableFirstColumnCellCssClass
		{
			get
			{
				return Convert.ToString(ViewState["TableFirstColumnCellCssClass"]) + "";
			}
			set
			{
				ViewState["TableFirstColumnCellCssClass"] = value;
			}
		}


		/// <summary>
		/// CSS class of the other cells.
		/// </summary>
		[Category("Appearance"), DefaultValue(""), Description("CSS class of the other cells.")]
		public string TableCellCssClass
		{
			get
			{
				return Convert.ToString(ViewState["TableCellCssClass"]) + "";
			}
			set
			{
				ViewState["TableCellCssClass"] = value;
			}
		}

		#endregion


		#region "Methods"

		/// <summary>
		/// Renders the table.
		/// </summary>
		protected override void Render(HtmlTextWriter writer)
		{
			writer.Write(GetTableHtml());
		}


		/// <summary>
		/// Returns the HTML table.
		/// </summary>
		public string GetTableHtml()
		{
			if ((TableParams == null) || (DataSource == null))
			{
				return "";
			}
			StringBuilder sb = new StringBuilder();
			sb.Append("<table" + (ID != null ? " id=\"" + ClientID + "\"" : "") + (CssClass != "" ? " class=\"" + CssClass + "\"" : "") + ">");
			for (int i = 0; i <= TableParams.GetUpperBound(0); i++)
			{
				// A row of the array left unset (no column) is no row of the table.
				if (TableParams[i, 1] == null)
				{
					continue;
				}
				string rowClass = (i == 0) ? TableFirstRowCellCSSClass : TableCellCssClass;
				string firstColumnClass = (i == 0) && (TableFirstRowCellCSSClass != "") ? TableFirstRowCellCSSClass : TableFirstColumnCellCssClass;
				sb.Append("<tr><td" + (firstColumnClass != "" ? " class=\"" + firstColumnClass + "\"" : "") + ">" + TableParams[i, 0] + "</td>");
				foreach (DataRow dr in DataSource.Rows)
				{
					sb.Append("<td" + (rowClass != "" ? " class=\"" + rowClass + "\"" : "") + ">" + GetCellValue(dr, i) + "</td>");
				}
				sb.Append("</tr>");
			}
			sb.Append("</table>");
			return sb.ToString();
		}


		/// <summary>
		/// Returns the value of the table row for the data row: the empty value text for an empty
		/// value, else the format with its macros resolved, else the column value.
		/// </summary>
		/// <param name="dr">Data row</param>
		/// <param name="paramIndex">Index of the table row in TableParams</param>
		protected string GetCellValue(DataRow dr, int paramIndex)
		{
			string column = TableParams[paramIndex, 1];
			string value = Convert.ToString(dr[column]) + "";
			if (value == "")
			{
				return (TableParams.GetUpperBound(1) >= 3) ? TableParams[paramIndex, 3] + "" : "";
			}
			if ((TableParams.GetUpperBound(1) >= 2) && (TableParams[paramIndex, 2] + "" != ""))
			{
				return CommonControlFunctions.ResolveMacros(TableParams[paramIndex, 2], dr);
			}
			return value;
		}

		#endregion
	}
}
