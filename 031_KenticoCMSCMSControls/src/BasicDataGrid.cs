using System;
using System.ComponentModel;
using System.Data;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Kentico.CMS.CMSControls
{
	/// <summary>
	/// Data grid that binds its data source by itself and handles sorting and paging.
	/// </summary>
	[ToolboxData("<{0}:BasicDataGrid runat=server></{0}:BasicDataGrid>")]
	public class BasicDataGrid : DataGrid
	{
		#region "Properties"

		/// <summary>
		/// Sort expression the data are sorted by, e.g. "UserName" or "UserName DESC".
		/// </summary>
		[Category("Behavior"), DefaultValue(""), Description("Sort expression the data are sorted by.")]
		public string SortField
		{
			get
			{
				return Convert.ToString(ViewState["SortField"]) + "";
			}
			set
			{
				ViewState["SortField"] = value;
			}
		}


		/// <summary>
		/// Indicates whether the grid sorts the data source itself when a column header is clicked.
		/// </summary>
		[Category("Behavior"), DefaultValue(true), Description("Indicates whether the grid sorts the data source itself.")]
		public bool ProcessSorting
		{
			get
			{
				return ViewState["ProcessSorting"] == null ? true : Convert.ToBoolean(ViewState["ProcessSorting"]);
			}
			set
			{
				ViewState["ProcessSorting"] = value;
			}
		}


		/// <summary>
		/// Indicates whether data binding should be performed by default.
		/// </summary>
		[Category("Behavior"), DefaultValue(true), Description("Indicates whether data binding should be performed by default.")]
		public bool DataBindByDefault
		{
			get
			{
				return ViewState["DataBindByDefault"] == null ? true : Convert.ToBoolean(ViewState["DataBindByDefault"]);
			}
			set
			{
				ViewState["DataBindByDefault"] = value;
			}
		}

		#endregion


		#region "Methods"

		/// <summary>
		/// Binds the data source set by the page.
		/// </summary>
		protected override void OnLoad(EventArgs e)
		{
			base.OnLoad(e);
			if (DataBindByDefault && (DataSource != null))
			{
				DataBind();
			}
		}


		/// <summary>
		/// Sorts the data source by SortField before the binding.
		/// </summary>
		public override void DataBind()
		{
			if (ProcessSorting && (SortField != ""))
			{
				DataView view = null;
				if (DataSource is DataSet)
				{
					view = ((DataSet)DataSource).Tables[0].DefaultView;
				}
				else if (DataSource is DataTable)
				{
					view = ((DataTable)DataSource).DefaultView;
				}
				else if (DataSource is DataView)
				{
					view = (DataView)DataSource;
				}
				if (view != null)
				{
					view.Sort = SortField;
					DataSource = view;
				}
			}
			base.DataBind();
		}


		/// <summary>
		/// A click on the column of SortField turns the direction, a click on another column sorts by it ascending.
		/// </summary>
		protected override void OnSortCommand(DataGridSortCommandEventArgs e)
		{
			if (ProcessSorting)
			{
				SortField = GetSortField(SortField, e.SortExpression);
				CurrentPageIndex = 0;
				if (DataSource != null)
				{
					DataBind();
				}
			}
			base.OnSortCommand(e);
		}


		/// <summary>
		/// Returns the new sort field: "Name" after "Name" gives "Name DESC", "Name DESC" gives "Name",
		/// another column gives the column itself.
		/// </summary>
		/// <param name="currentSortField">Current sort field</param>
		/// <param name="sortExpression">Sort expression of the clicked column</param>
		public static string GetSortField(string currentSortField, string sortExpression)
		{
			if (currentSortField.ToLower() == sortExpression.ToLower())
			{
				return sortExpression + " DESC";
			}
			return sortExpression;
		}


		/// <summary>
		/// Shows the requested page.
		/// </summary>
		protected override void OnPageIndexChanged(DataGridPageChangedEventArgs e)
		{
			CurrentPageIndex = e.NewPageIndex;
			if (DataSource != null)
			{
				DataBind();
			}
			base.OnPageIndexChanged(e);
		}

		#endregion
	}
}
