using System;
using System.Data;
using System.ComponentModel;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Kentico.CMS.CMSControls
{
	/// <summary>
	/// Calendar that shows the data items on the days given by their DayField column. Each item is
	/// rendered by the ItemTemplate in a DataCalendarItem whose DataItem is the DataRow.
	/// </summary>
	[ToolboxData("<{0}:BasicCalendar runat=server></{0}:BasicCalendar>"), ParseChildren(true), PersistChildren(false)]
	public class BasicCalendar : Calendar
	{
		#region "Variables"

		private object mDataSource = null;
		private ITemplate mItemTemplate = null;

		#endregion


		#region "Properties"

		/// <summary>
		/// Data source: DataSet (first table), DataTable or DataView.
		/// </summary>
		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public object DataSource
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
		/// Name of the date column that places the item on a day.
		/// </summary>
		[Category("Behavior"), DefaultValue(""), Description("Name of the date column that places the item on a day.")]
		public string DayField
		{
			get
			{
				return Convert.ToString(ViewState["DayField"]) + "";
			}
			set
			{
				ViewState["DayField"] = value;
			}
		}


		/// <summary>
		/// Template of one item in the day cell.
		/// </summary>
		[Browsable(false), PersistenceMode(PersistenceMode.InnerProperty), TemplateContainer(typeof(DataCalendarItem))]
		public ITemplate ItemTemplate
		{
			get
			{
				return mItemTemplate;
			}
			set
			{
				mItemTemplate = value;
			}
		}

		#endregion


		#region "Methods"

		/// <summary>
		/// Adds the items of the day to the day cell.
		/// </summary>
		protected override void OnDayRender(TableCell cell, CalendarDay day)
		{
			DataTable table = null;
			if (DataSource is DataSet)
			{
				table = ((DataSet)DataSource).Tables[0];
			}
			else if (DataSource is DataTable)
			{
				table = (DataTable)DataSource;
			}
			else if (DataSource is DataView)
			{
				table = ((DataView)DataSource).ToTable();
			}

			if ((table != null) && (ItemTemplate != null) && (DayField != "") && table.Columns.Contains(DayField))
			{
				foreach (DataRow dr in table.Rows)
				{
					// Rows with no date are not shown; the time of day is ignored.
					if ((dr[DayField] != DBNull.Value) && (Convert.ToDateTime(dr[DayField]).Date == day.Date))
					{
						DataCalendarItem item = new DataCalendarItem(dr);
						ItemTemplate.InstantiateIn(item);
						item.DataBind();
						cell.Controls.Add(item);
					}
				}
			}
			base.OnDayRender(cell, day);
		}

		#endregion
	}
}
