using System;
using System.Collections;
using System.ComponentModel;
using System.Configuration;
using System.Data;
using System.Web.UI;
using System.Web.UI.WebControls;
using Kentico.CMS.TreeEngine;

namespace Kentico.CMS.CMSControls
{
	/// <summary>
	/// Repeater that shows the documents selected from the content tree through the transformations.
	/// </summary>
	[ToolboxData("<{0}:CMSRepeater runat=server></{0}:CMSRepeater>")]
	public class CMSRepeater : BasicRepeater
	{
		#region "Variables"

		/// <summary>
		/// This is created lazily by the TreeProvider getter.
		/// </summary>
		private TreeProvider mTreeProvider;

		#endregion


		#region "Document selection properties"

		/// <summary>
		/// Path of the documents to be selected, e.g. /news/%; if not set, the documents under the
		/// alias path of the aliaspath query string parameter (a friendly URL's page).
		/// </summary>
		[Category("Behavior"), DefaultValue(""), Description("Path of the documents to be selected, e.g. /news/%.")]
		public string SelectNodesPath
		{
			get { return (Convert.ToString(ViewState["SelectNodesPath"]) + "" == "") && (Context != null) && (Page.Request.QueryString["aliaspath"] + "" != "") ? Page.Request.QueryString["aliaspath"].TrimEnd('/') + "/%" : Convert.ToString(ViewState["SelectNodesPath"]) + ""; }
			set { ViewState["SelectNodesPath"] = value; }
		}

		/// <summary>
		/// Type of the SelectNodesPath.
		/// </summary>
		[Category("Behavior"), DefaultValue(TreePathTypeEnum.AliasPath), Description("Type of the path.")]
		public TreePathTypeEnum SelectNodesPathType
		{
			get { return ViewState["SelectNodesPathType"] == null ? TreePathTypeEnum.AliasPath : (TreePathTypeEnum)ViewState["SelectNodesPathType"]; }
			set { ViewState["SelectNodesPathType"] = value; }
		}

		/// <summary>
		/// Name of the content class to be selected in format application.class.
		/// </summary>
		[Category("Behavior"), DefaultValue(""), Description("Name of the content class to be selected in format application.class.")]
		public string SelectNodesClassName
		{
			get { return Convert.ToString(ViewState["SelectNodesClassName"]) + ""; }
			set { ViewState["SelectNodesClassName"] = value; }
		}

		/// <summary>
		/// WHERE condition to be used to filter the nodes.
		/// </summary>
		[Category("Behavior"), DefaultValue(""), Description("WHERE condition to be used to filter the nodes.")]
		public string SelectNodesWhere
		{
			get { return Convert.ToString(ViewState["SelectNodesWhere"]) + ""; }
			set { ViewState["SelectNodesWhere"] = value; }
		}

		/// <summary>
		/// ORDER BY expression of the selected nodes.
		/// </summary>
		[Category("Behavior"), DefaultValue(""), Description("ORDER BY expression.")]
		public string SelectNodesOrderBy
		{
			get { return Convert.ToString(ViewState["SelectNodesOrderBy"]) + ""; }
			set { ViewState["SelectNodesOrderBy"] = value; }
		}

		/// <summary>
		/// Maximum relative node level to be returned. Value 1 returns only the node itself, -1 means no limit.
		/// </summary>
		[Category("Behavior"), DefaultValue(-1), Description("Maximum relative node level to be returned. Use -1 for no limit.")]
		public int SelectNodesMaxRelativeLevel
		{
			get { return ViewState["SelectNodesMaxRelativeLevel"] == null ? -1 : Convert.ToInt32(ViewState["SelectNodesMaxRelativeLevel"]); }
			set { ViewState["SelectNodesMaxRelativeLevel"] = value; }
		}

		/// <summary>
		/// Indicates whether only published documents are selected.
		/// </summary>
		[Category("Behavior"), DefaultValue(true), Description("Indicates whether only published documents are selected.")]
		public bool SelectOnlyPublished
		{
			get { return ViewState["SelectOnlyPublished"] == null ? true : Convert.ToBoolean(ViewState["SelectOnlyPublished"]); }
			set { ViewState["SelectOnlyPublished"] = value; }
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
			set { ViewState["CacheMinutes"] = value; }
		}

		/// <summary>
		/// Name of the cache item the control will use.
		/// </summary>
		[Category("Behavior"), DefaultValue(""), Description("Name of the cache item the control will use.")]
		public string CacheItemName
		{
			get { return Convert.ToString(ViewState["CacheItemName"]) + ""; }
			set { ViewState["CacheItemName"] = value; }
		}

		/// <summary>
		/// Code of the preferred culture (en-us, ...). If it's not specified, it is read from the session or from the CMSDefaultCultureCode setting.
		/// </summary>
		[Category("Behavior"), DefaultValue(""), Description("Code of the preferred culture (en-us, fr-fr, etc.).")]
		public string PreferredCultureCode
		{
			get { return CommonControlFunctions.GetPreferredCultureCode(ViewState); }
			set { ViewState["PreferredCultureCode"] = value; }
		}

		/// <summary>
		/// Indicates if the results should be combined with default language versions in case the translated version is not available.
		/// </summary>
		[Category("Behavior"), DefaultValue(false), Description("Indicates if the results should be combined with default language versions.")]
		public bool CombineWithDefaultCulture
		{
			get
			{
				if (ViewState["CombineWithDefaultCulture"] == null)
				{
					return (ConfigurationManager.AppSettings["CMSCombineWithDefaultCulture"] + "").Trim().ToLower() == "true";
				}
				return Convert.ToBoolean(ViewState["CombineWithDefaultCulture"]);
			}
			set { ViewState["CombineWithDefaultCulture"] = value; }
		}

		/// <summary>
		/// If set, only the documents the user may read are shown.
		/// </summary>
		[Category("Behavior"), DefaultValue(0), Description("ID of the user whose read permissions filter the documents. Zero means no check.")]
		public int CheckPermissionsForUserID
		{
			get { return Convert.ToInt32(ViewState["CheckPermissionsForUserID"]); }
			set { ViewState["CheckPermissionsForUserID"] = value; }
		}

		/// <summary>
		/// Tree provider instance.
		/// </summary>
		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public TreeProvider TreeProvider
		{
			get
			{
				if (mTreeProvider == null)
				{
					mTreeProvider = new TreeProvider();
					mTreeProvider.CombineWithDefaultCulture = CombineWithDefaultCulture;
				}
				return mTreeProvider;
			}
			set { mTreeProvider = value; }
		}

		#endregion

		#region "Transformation properties"

		/// <summary>
		/// Transformation name in format application.class.transformation.
		/// </summary>
		[Category("Behavior"), DefaultValue(""), Description("Transformation name in format application.class.transformation.")]
		public string TransformationName
		{
			get { return Convert.ToString(ViewState["TransformationName"]) + ""; }
			set { ViewState["TransformationName"] = value; }
		}

		/// <summary>
		/// Transformation name in format application.class.transformation applied to alternating items.
		/// </summary>
		[Category("Behavior"), DefaultValue(""), Description("Transformation name in format application.class.transformation applied to alternating items.")]
		public string AlternatingTransformationName
		{
			get { return Convert.ToString(ViewState["AlternatingTransformationName"]) + ""; }
			set { ViewState["AlternatingTransformationName"] = value; }
		}

		#endregion

		#region "Methods"

		/// <summary>
		/// Templates are loaded before BasicRepeater binds.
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
		/// Selects the documents at binding time when no data source is set and a path is given.
		/// </summary>
		protected override IEnumerable GetData()
		{
			if ((DataSource == null) && (SelectNodesPath != ""))
			{
				DataSource = GetDocuments();
			}
			return base.GetData();
		}

		/// <summary>
		/// Selects the documents (through the cache) as a DataView.
		/// </summary>
		protected DataView GetDocuments()
		{
			DataSet ds = (DataSet)CommonControlFunctions.GetCachedData(this, CacheMinutes, CacheItemName, delegate { return CommonControlFunctions.SelectDocuments(TreeProvider, SelectNodesPath, SelectNodesPathType, PreferredCultureCode, SelectNodesClassName, SelectNodesWhere, SelectNodesOrderBy, SelectNodesMaxRelativeLevel, SelectOnlyPublished, CheckPermissionsForUserID); });
			return ds.Tables[0].DefaultView;
		}

		#endregion
	}
}
