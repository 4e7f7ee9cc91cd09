using System;
using System.ComponentModel;
using System.Configuration;
using System.Data;
using System.Text;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using Kentico.CMS.TreeEngine;

namespace Kentico.CMS.CMSControls
{
	/// <summary>
	/// Results of the full-text search of the documents under Path (TreeProvider.Search). Where no
	/// search expression is set, the searchtext and searchmode query string parameters are used.
	/// </summary>
	[ToolboxData("<{0}:CMSSearchResults runat=server></{0}:CMSSearchResults>")]
	public class CMSSearchResults : WebControl
	{
		#region "Variables"

		private TreeProvider mTreeProvider;

		#endregion


		#region "Properties"

		/// <summary>
		/// Path of the document the search starts at (its child documents are searched too).
		/// </summary>
		[Category("Behavior"), DefaultValue("/"), Description("Path of the document the search starts at.")]
		public string Path
		{
			get
			{
				return Convert.ToString(ViewState["Path"]) + "" == "" ? "/" : Convert.ToString(ViewState["Path"]);
			}
			set
			{
				ViewState["Path"] = value;
			}
		}


		/// <summary>
		/// Type of the path.
		/// </summary>
		[Category("Behavior"), DefaultValue(TreePathTypeEnum.AliasPath), Description("Type of the path.")]
		public TreePathTypeEnum PathType
		{
			get
			{
				return ViewState["PathType"] == null ? TreePathTypeEnum.AliasPath : (TreePathTypeEnum)ViewState["PathType"];
			}
			set
			{
				ViewState["PathType"] = value;
			}
		}


		/// <summary>
		/// Searched text; the searchtext query string parameter if not set.
		/// </summary>
		[Category("Behavior"), DefaultValue(""), Description("Searched text.")]
		public string SearchExpression
		{
			get
			{
				if ((ViewState["SearchExpression"] == null) && (Context != null))
				{
					return Page.Request.QueryString["searchtext"] + "";
				}
				return Convert.ToString(ViewState["SearchExpression"]) + "";
			}
			set
			{
				ViewState["SearchExpression"] = value;
			}
		}


		/// <summary>
		/// Search mode; the searchmode query string parameter if not set.
		/// </summary>
		[Category("Behavior"), DefaultValue(SearchModeEnum.AnyWord), Description("Search mode.")]
		public SearchModeEnum SearchMode
		{
			get
			{
				if ((ViewState["SearchMode"] == null) && (Context != null) && (Page.Request.QueryString["searchmode"] + "" != ""))
				{
					return (SearchModeEnum)Convert.ToInt32(Page.Request.QueryString["searchmode"]);
				}
				return ViewState["SearchMode"] == null ? SearchModeEnum.AnyWord : (SearchModeEnum)ViewState["SearchMode"];
			}
			set
			{
				ViewState["SearchMode"] = value;
			}
		}


		/// <summary>
		/// ID of the user whose read permission filters the results; 0 for no check.
		/// </summary>
		[Category("Behavior"), DefaultValue(0), Description("ID of the user whose read permission filters the results.")]
		public int CheckPermissionsForUserID
		{
			get
			{
				return Convert.ToInt32(ViewState["CheckPermissionsForUserID"]);
			}
			set
			{
				ViewState["CheckPermissionsForUserID"] = value;
			}
		}


		/// <summary>
		/// Indicates whether only published documents are found.
		/// </summary>
		[Category("Behavior"), DefaultValue(false), Description("Indicates whether only published documents are found.")]
		public bool SearchOnlyPublished
		{
			get
			{
				return Convert.ToBoolean(ViewState["SearchOnlyPublished"]);
			}
			set
			{
				ViewState["SearchOnlyPublished"] = value;
			}
		}


		/// <summary>
		/// URL the ID path of the found document is appended to; the URL of the document if not set.
		/// </summary>
		[Category("Behavior"), DefaultValue(""), Description("URL the ID path of the found document is appended to.")]
		public string TargetURL
		{
			get
			{
				return Convert.ToString(ViewState["TargetURL"]) + "";
			}
			set
			{
				ViewState["TargetURL"] = value;
			}
		}


		/// <summary>
		/// Target frame of the result links.
		/// </summary>
		[Category("Behavior"), DefaultValue(""), Description("Target frame of the result links.")]
		public string TargetFrame
		{
			get
			{
				return Convert.ToString(ViewState["TargetFrame"]) + "";
			}
			set
			{
				ViewState["TargetFrame"] = value;
			}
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
				}
				return mTreeProvider;
			}
			set
			{
				mTreeProvider = value;
			}
		}

		#endregion


		#region "Methods"

		/// <summary>
		/// Searches and renders the list of the found documents.
		/// </summary>
		protected override void RenderContents(HtmlTextWriter writer)
		{
			if (SearchExpression.Trim() == "")
			{
				return;
			}
			DataSet results = TreeProvider.Search(Path, PathType, SearchExpression, SearchMode, true, null, false, SearchOnlyPublished);
			if ((results != null) && (CheckPermissionsForUserID != 0))
			{
				results = new TreeSecurityProvider(TreeProvider).FilterDataSetByPermissions(results, NodePermissionsEnum.Read, CheckPermissionsForUserID);
			}
			writer.Write(GetResultsHtml(results));
		}


		/// <summary>
		/// Returns the list of links to the found documents, or the text that nothing was found.
		/// </summary>
		/// <param name="results">Found documents</param>
		public string GetResultsHtml(DataSet results)
		{
			if ((results == null) || (results.Tables.Count == 0) || (results.Tables[0].Rows.Count == 0))
			{
				return "<span class=\"CMSSearchResultsNoResults\">" + HttpUtility.HtmlEncode(ResMan.GetString("CMSSearchResults.NoResults")) + "</span>";
			}
			StringBuilder sb = new StringBuilder();
			sb.Append("<ol class=\"CMSSearchResultsList\">");
			foreach (DataRow dr in results.Tables[0].Rows)
			{
				string url = null;
				if (TargetURL != "")
				{
					url = TargetURL + HttpUtility.UrlEncode(Convert.ToString(dr["IDPath"]));
				}
				else
				{
					url = CommonControlFunctions.GetUrl(dr["AliasPath"]);
				}
				sb.Append("<li class=\"CMSSearchResultsItem\"><a href=\"" + HttpUtility.HtmlAttributeEncode(url) + "\"" + (TargetFrame != "" ? " target=\"" + TargetFrame + "\"" : "") + ">" + HttpUtility.HtmlEncode(Convert.ToString(dr["NodeName"])) + "</a></li>");
			}
			sb.Append("</ol>");
			return sb.ToString();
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
