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
	/// Bread crumbs: links to the documents on the path from the top of the site to the current
	/// document, e.g. Products &gt; Phones &gt; Nokia.
	/// </summary>
	[ToolboxData("<{0}:CMSBreadCrumbs runat=server></{0}:CMSBreadCrumbs>")]
	public class CMSBreadCrumbs : WebControl
	{
		#region "Variables"

		private TreeProvider mTreeProvider;

		#endregion


		#region "Properties"

		/// <summary>
		/// Alias path (without culture) of the current document; the aliaspath query string parameter if not set.
		/// </summary>
		[Category("Behavior"), DefaultValue(""), Description("Alias path of the current document.")]
		public string SelectNodesPath
		{
			get
			{
				if ((Convert.ToString(ViewState["SelectNodesPath"]) + "" == "") && (Context != null))
				{
					return Page.Request.QueryString["aliaspath"] + "";
				}
				return Convert.ToString(ViewState["SelectNodesPath"]) + "";
			}
			set
			{
				ViewState["SelectNodesPath"] = value;
			}
		}


		/// <summary>
		/// HTML put between the items.
		/// </summary>
		[Category("Appearance"), DefaultValue("&gt;"), Description("HTML put between the items.")]
		public string BreadCrumbSeparator
		{
			get
			{
				return ViewState["BreadCrumbSeparator"] == null ? "&gt;" : Convert.ToString(ViewState["BreadCrumbSeparator"]);
			}
			set
			{
				ViewState["BreadCrumbSeparator"] = value;
			}
		}


		/// <summary>
		/// Indicates whether the current document is shown as a link too.
		/// </summary>
		[Category("Behavior"), DefaultValue(false), Description("Indicates whether the current document is shown as a link.")]
		public bool ShowCurrentItemAsLink
		{
			get
			{
				return Convert.ToBoolean(ViewState["ShowCurrentItemAsLink"]);
			}
			set
			{
				ViewState["ShowCurrentItemAsLink"] = value;
			}
		}


		/// <summary>
		/// Target frame of the links.
		/// </summary>
		[Category("Behavior"), DefaultValue(""), Description("Target frame of the links.")]
		public string UrlTarget
		{
			get
			{
				return Convert.ToString(ViewState["UrlTarget"]) + "";
			}
			set
			{
				ViewState["UrlTarget"] = value;
			}
		}


		/// <summary>
		/// Code of the preferred culture.
		/// </summary>
		[Category("Behavior"), DefaultValue(""), Description("Code of the preferred culture (en-us, fr-fr, etc.).")]
		public string PreferredCultureCode
		{
			get
			{
				return CommonControlFunctions.GetPreferredCultureCode(ViewState);
			}
			set
			{
				ViewState["PreferredCultureCode"] = value;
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
		/// Returns the alias paths on the way to the given one: "/a/b" gives "/a", "/a/b".
		/// </summary>
		/// <param name="aliasPath">Alias path</param>
		public static string[] GetParentPaths(string aliasPath)
		{
			string[] parts = aliasPath.Trim('/').Split('/');
			if (parts[0] == "")
			{
				return new string[0];
			}
			string[] paths = new string[parts.Length];
			string path = "";
			for (int i = 0; i < parts.Length; i++)
			{
				path += "/" + parts[i];
				paths[i] = path;
			}
			return paths;
		}


		/// <summary>
		/// Renders the links.
		/// </summary>
		protected override void RenderContents(HtmlTextWriter writer)
		{
			string[] paths = GetParentPaths(SelectNodesPath);
			if (paths.Length == 0)
			{
				return;
			}
			string culturePrefix = CommonControlFunctions.UseMultilingualSupport() ? "/" + PreferredCultureCode : "";
			string where = "";
			foreach (string path in paths)
			{
				where += (where == "" ? "" : ", ") + "N'" + (culturePrefix + path).Replace("'", "''") + "'";
			}
			DataSet ds = TreeProvider.SelectNodes(culturePrefix + "/%", TreePathTypeEnum.AliasPath, "", "AliasPath IN (" + where + ")", "NodeLevel", -1, true);

			StringBuilder sb = new StringBuilder();
			DataRowCollection rows = ds.Tables[0].Rows;
			for (int i = 0; i < rows.Count; i++)
			{
				DataRow dr = rows[i];
				string caption = HttpUtility.HtmlEncode(Convert.ToString(dr["NodeName"]));
				if (i > 0)
				{
					sb.Append(" " + BreadCrumbSeparator + " ");
				}
				if ((i < rows.Count - 1) || ShowCurrentItemAsLink)
				{
					string jsUrl = "";
					string url = CommonControlFunctions.GetMenuItemUrl(this, dr, true, ref jsUrl);
					sb.Append("<a href=\"" + HttpUtility.UrlPathEncode(url) + "\" class=\"CMSBreadCrumbsLink\"" + (UrlTarget != "" ? " target=\"" + UrlTarget + "\"" : "") + (jsUrl != "" ? " onclick=\"" + jsUrl + "\"" : "") + ">" + caption + "</a>");
				}
				else
				{
					sb.Append("<span class=\"CMSBreadCrumbsCurrentItem\">" + caption + "</span>");
				}
			}
			writer.Write(sb.ToString());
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
