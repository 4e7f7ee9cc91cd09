using System;
using System.ComponentModel;
using System.Web.UI;
using Kentico.CMS.DataEngine;

namespace Kentico.CMS.CMSControls
{
	/// <summary>
	/// Data grid that shows the result of a named query.
	/// </summary>
	[ToolboxData("<{0}:QueryDataGrid runat=server></{0}:QueryDataGrid>")]
	public class QueryDataGrid : BasicDataGrid
	{
		#region "Variables"

		private GeneralConnection mGeneralConnection = null;

		#endregion


		#region "Properties"

		/// <summary>
		/// Query name in format application.class.query.
		/// </summary>
		[Category("Behavior"), DefaultValue(""), Description("Query name in format application.class.query.")]
		public string QueryName
		{
			get
			{
				return Convert.ToString(ViewState["QueryName"]) + "";
			}
			set
			{
				ViewState["QueryName"] = value;
			}
		}


		/// <summary>
		/// Where condition.
		/// </summary>
		[Category("Behavior"), DefaultValue(""), Description("Where condition.")]
		public string WhereCondition
		{
			get
			{
				return Convert.ToString(ViewState["WhereCondition"]) + "";
			}
			set
			{
				ViewState["WhereCondition"] = value;
			}
		}


		/// <summary>
		/// Order by expression.
		/// </summary>
		[Category("Behavior"), DefaultValue(""), Description("Order By expression.")]
		public string OrderBy
		{
			get
			{
				return Convert.ToString(ViewState["OrderBy"]) + "";
			}
			set
			{
				ViewState["OrderBy"] = value;
			}
		}


		/// <summary>
		/// Connection the query runs on; created on first use unless one was assigned.
		/// </summary>
		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public GeneralConnection GeneralConnection
		{
			get
			{
				if (mGeneralConnection == null)
				{
					mGeneralConnection = new GeneralConnection();
				}
				return mGeneralConnection;
			}
			set
			{
				mGeneralConnection = value;
			}
		}

		#endregion


		#region "Methods"

		/// <summary>
		/// Runs the query when the page has set no data source. On a postback the rows come back
		/// from the view state, so that the commands of their buttons are raised, and the query
		/// runs again after them.
		/// </summary>
		protected override void OnLoad(EventArgs e)
		{
			if ((DataSource == null) && (QueryName != "") && !Page.IsPostBack)
			{
				LoadData();
			}
			base.OnLoad(e);
		}


		protected override void OnPreRender(EventArgs e)
		{
			if (Page.IsPostBack && (DataSource == null) && (QueryName != ""))
			{
				ReloadData();
			}
			base.OnPreRender(e);
		}


		/// <summary>
		/// Runs the query again (e.g. after WhereCondition has changed) and binds the result.
		/// </summary>
		public void ReloadData()
		{
			LoadData();
			DataBind();
		}


		/// <summary>
		/// Runs the query; without a query name nothing is loaded.
		/// </summary>
		private void LoadData()
		{
			if (QueryName != "")
			{
				DataSource = GeneralConnection.ExecuteQuery(QueryName, null, WhereCondition, OrderBy).Tables[0].DefaultView;
			}
		}

		#endregion
	}
}
