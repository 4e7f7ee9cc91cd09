using System;
using System.Collections;
using System.ComponentModel;
using System.Configuration;
using System.Web.UI;
using Kentico.CMS.DataEngine;

namespace Kentico.CMS.CMSControls
{
	/// <summary>
	/// Repeater that shows the result of a named query through the transformations.
	/// </summary>
	[ToolboxData("<{0}:QueryRepeater runat=server></{0}:QueryRepeater>")]
	public class QueryRepeater : BasicRepeater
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


		/// <summary>
		/// Transformation name in format application.class.transformation.
		/// </summary>
		[Category("Behavior"), DefaultValue(""), Description("Transformation name in format application.class.transformation.")]
		public string TransformationName
		{
			get
			{
				return Convert.ToString(ViewState["TransformationName"]) + "";
			}
			set
			{
				ViewState["TransformationName"] = value;
			}
		}


		/// <summary>
		/// Transformation name in format application.class.transformation applied to alternating items.
		/// </summary>
		[Category("Behavior"), DefaultValue(""), Description("Transformation name in format application.class.transformation applied to alternating items.")]
		public string AlternatingTransformationName
		{
			get
			{
				return Convert.ToString(ViewState["AlternatingTransformationName"]) + "";
			}
			set
			{
				ViewState["AlternatingTransformationName"] = value;
			}
		}


		/// <summary>
		/// Number of minutes the retrieved content is cached for. Zero indicates that the content will not be cached.
		/// </summary>
		[Category("Behavior"), DefaultValue(0), Description("Number of minutes the retrieved content is cached for. Zero indicates that the content will not be cached.")]
		public int CacheMinutes
		{
			get
			{
				if (ViewState["CacheMinutes"] == null)
				{
					ViewState["CacheMinutes"] = (ConfigurationManager.AppSettings["CMSCacheMinutes"] + "" != "") ? ConfigurationManager.AppSettings["CMSCacheMinutes"] : "0";
				}
				return Convert.ToInt32(ViewState["CacheMinutes"]);
			}
			set
			{
				ViewState["CacheMinutes"] = value;
			}
		}


		/// <summary>
		/// Name of the cache item the control will use.
		/// </summary>
		[Category("Behavior"), DefaultValue(""), Description("Name of the cache item the control will use.")]
		public string CacheItemName
		{
			get
			{
				return Convert.ToString(ViewState["CacheItemName"]) + "";
			}
			set
			{
				ViewState["CacheItemName"] = value;
			}
		}

		#endregion


		#region "Methods"

		/// <summary>
		/// Templates are loaded before the data, BasicRepeater binds them.
		/// </summary>
		protected override void OnLoad(EventArgs e)
		{
			if (TransformationName != "")
			{
				ItemTemplate = CommonControlFunctions.LoadTransformation(Page, TransformationName);
			}
			if (AlternatingTransformationName != "")
			{
				AlternatingItemTemplate = CommonControlFunctions.LoadTransformation(Page, AlternatingTransformationName);
			}
			base.OnLoad(e);
		}


		/// <summary>
		/// Runs the query at binding time, when the page has set no data source, so that a query
		/// name or where condition set by data binding is used.
		/// </summary>
		protected override IEnumerable GetData()
		{
			if ((DataSource == null) && (QueryName != ""))
			{
				DataSource = CommonControlFunctions.GetCachedData(this, CacheMinutes, CacheItemName, delegate { return GeneralConnection.ExecuteQuery(QueryName, null, WhereCondition, OrderBy).Tables[0].DefaultView; });
			}
			return base.GetData();
		}

		#endregion
	}
}
