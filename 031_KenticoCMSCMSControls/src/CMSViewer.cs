using System;
using System.ComponentModel;
using System.Configuration;
using System.Data;
using System.IO;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Xml;
using System.Xml.Xsl;
using Kentico.CMS.MetadataEngine;
using Kentico.CMS.TreeEngine;

namespace Kentico.CMS.CMSControls
{
	/// <summary>
	/// Shows the selected document (or documents), or a version of a document from the version
	/// history, through an XSL transformation from the metadata folder.
	/// </summary>
	[ToolboxData("<{0}:CMSViewer runat=server></{0}:CMSViewer>")]
	public class CMSViewer : WebControl
	{
		#region "Variables"

		/// <summary>
		/// This is created lazily by the TreeProvider getter.
		/// </summary>
		private TreeProvider mTreeProvider;

		#endregion


		#region "Document selection properties"

		/// <summary>
		/// Path of the documents to be selected, e.g. /news/%; if not set, the alias path of the
		/// aliaspath query string parameter (a friendly URL's page).
		/// </summary>
		[Category("Behavior"), DefaultValue(""), Description("Path of the documents to be selected, e.g. /news/%.")]
		public string SelectNodesPath
		{
			get { return (Convert.ToString(ViewState["SelectNodesPath"]) + "" == "") && (Context != null) ? Page.Request.QueryString["aliaspath"] + "" : Convert.ToString(ViewState["SelectNodesPath"]) + ""; }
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

		#region "Viewer properties"

		/// <summary>
		/// XSL transformation name in format application.class.transformation; the class name
		/// with ".default" if not set.
		/// </summary>
		[Category("Behavior"), DefaultValue(""), Description("Transformation name in format application.class.transformation.")]
		public string TransformationName
		{
			get { return Convert.ToString(ViewState["TransformationName"]) + ""; }
			set { ViewState["TransformationName"] = value; }
		}

		/// <summary>
		/// ID of the version history record to be shown instead of the selected document; 0 for none.
		/// </summary>
		[Category("Behavior"), DefaultValue(0), Description("ID of the version history record to be shown.")]
		public int VersionHistoryID
		{
			get { return Convert.ToInt32(ViewState["VersionHistoryID"]); }
			set { ViewState["VersionHistoryID"] = value; }
		}

		/// <summary>
		/// One item, all selected items, or one published item (live site).
		/// </summary>
		[Category("Behavior"), DefaultValue(CMSViewerViewModeEnum.Default), Description("View mode.")]
		public CMSViewerViewModeEnum ViewMode
		{
			get { return ViewState["ViewMode"] == null ? CMSViewerViewModeEnum.Default : (CMSViewerViewModeEnum)ViewState["ViewMode"]; }
			set { ViewState["ViewMode"] = value; }
		}

		#endregion


		#region "Methods"

		/// <summary>
		/// Renders the transformed documents.
		/// </summary>
		protected override void RenderContents(HtmlTextWriter writer)
		{
			DataSet ds = null;
			if (VersionHistoryID > 0)
			{
				Kentico.CMS.TreeEngine.TreeNode node = new VersionManager(TreeProvider).GetVersion(VersionHistoryID);
				if (node == null)
				{
					return;
				}
				ds = node.DataRow.Table.DataSet;
			}
			else
			{
				if (SelectNodesPath == "")
				{
					return;
				}
				ds = (DataSet)CommonControlFunctions.GetCachedData(this, CacheMinutes, CacheItemName, delegate
				{
					DataSet selected = SelectDocuments(SelectNodesClassName);
					// Without a class name the documents are selected again as the first one's class,
					// with the fields of that class.
					if ((SelectNodesClassName == "") && (selected != null) && (selected.Tables.Count > 0) && (selected.Tables[0].Rows.Count > 0))
					{
						selected = SelectDocuments(Convert.ToString(selected.Tables[0].Rows[0]["ClassName"]));
					}
					return selected;
				});
			}
			if ((ds == null) || (ds.Tables.Count == 0) || (ds.Tables[0].Rows.Count == 0))
			{
				return;
			}

			string transformationName = TransformationName;
			if (transformationName == "")
			{
				// The table of the selected documents is named by their class, e.g. "cms.product".
				transformationName = (SelectNodesClassName != "" ? SelectNodesClassName : ds.Tables[0].TableName) + ".default";
			}
			writer.Write(Transform(ds, transformationName, ViewMode != CMSViewerViewModeEnum.MultipleItems, Page.Request.ApplicationPath));
		}


		/// <summary>
		/// Selects the documents of the selection properties as the given class.
		/// </summary>
		DataSet SelectDocuments(string className)
		{
			return CommonControlFunctions.SelectDocuments(TreeProvider, SelectNodesPath, SelectNodesPathType, PreferredCultureCode, className, SelectNodesWhere, SelectNodesOrderBy, SelectNodesMaxRelativeLevel, ViewMode == CMSViewerViewModeEnum.LiveSite, CheckPermissionsForUserID);
		}


		/// <summary>
		/// Transforms the documents (their DataSet XML, one element per document named by the
		/// class) by the XSL transformation; where the metadata hold no transformation of that name,
		/// the one generated from the class form is used. URLs starting with ~/ are resolved.
		/// </summary>
		/// <param name="ds">Documents</param>
		/// <param name="transformationName">Transformation name</param>
		/// <param name="singleItem">Only the first document is transformed</param>
		/// <param name="applicationPath">Application path ~/ stands for</param>
		public static string Transform(DataSet ds, string transformationName, bool singleItem, string applicationPath)
		{
			if (singleItem && (ds.Tables[0].Rows.Count > 1))
			{
				DataSet first = ds.Clone();
				first.Tables[0].ImportRow(ds.Tables[0].Rows[0]);
				ds = first;
			}

			XslTransform transform = MetadataProvider.GetTransformation(transformationName);
			if (transform == null)
			{
				transform = new XslTransform();
				transform.Load(TransformationGenerator.GetXSLTransformation(transformationName), null, null);
			}

			XmlDocument xml = new XmlDocument();
			xml.LoadXml(ds.GetXml());
			StringWriter sw = new StringWriter();
			transform.Transform(xml, null, sw, null);
			return Kentico.CMS.CMSOutputFilter.OutputFilter.ResolveUrls(sw.ToString(), applicationPath);
		}


		/// <summary>
		/// Render HTML tag.
		/// </summary>
		protected override HtmlTextWriterTag TagKey
		{
			get
			{
				if ((ConfigurationManager.AppSettings["CMSControlElement"] != null) && ConfigurationManager.AppSettings["CMSControlElement"].ToLower().Trim() == "div")
				{
					return HtmlTextWriterTag.Div;
				}
				return HtmlTextWriterTag.Span;
			}
		}

		#endregion
	}
}
