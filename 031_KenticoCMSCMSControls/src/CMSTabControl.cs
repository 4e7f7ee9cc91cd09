using System;
using System.ComponentModel;
using System.Configuration;
using System.Data;
using System.Web;
using System.Web.UI;
using Kentico.CMS.TreeEngine;

namespace Kentico.CMS.CMSControls
{
	/// <summary>
	/// Tabs of the menu items of one level of the content tree. The tab of the highlighted
	/// document (or of its parent at this level) is selected.
	/// </summary>
	[ToolboxData("<{0}:CMSTabControl runat=server></{0}:CMSTabControl>")]
	public class CMSTabControl : BasicTabControl
	{
		#region "Variables"

		private TreeProvider mTreeProvider;

		#endregion


		#region "Properties"

		/// <summary>
		/// Path of the menu items shown as tabs (one level).
		/// </summary>
		[Category("Behavior"), DefaultValue("/%"), Description("Path of the menu items shown as tabs.")]
		public string SelectNodesPath
		{
			get
			{
				if (Convert.ToString(ViewState["SelectNodesPath"]) + "" == "")
				{
					return CommonControlFunctions.AddBaseAliasPath("/%");
				}
				return CommonControlFunctions.AddBaseAliasPath(Convert.ToString(ViewState["SelectNodesPath"]));
			}
			set
			{
				ViewState["SelectNodesPath"] = value;
			}
		}


		/// <summary>
		/// Where condition.
		/// </summary>
		[Category("Behavior"), DefaultValue(""), Description("Where condition.")]
		public string SelectNodesWhere
		{
			get
			{
				return Convert.ToString(ViewState["SelectNodesWhere"]) + "";
			}
			set
			{
				ViewState["SelectNodesWhere"] = value;
			}
		}


		/// <summary>
		/// Alias path of the highlighted document; the aliaspath query string parameter if not set.
		/// </summary>
		[Category("Behavior"), DefaultValue(""), Description("Alias path of the highlighted document.")]
		public string HighlightedNodePath
		{
			get
			{
				if ((Convert.ToString(ViewState["HighlightedNodePath"]) + "" == "") && (Context != null))
				{
					return Page.Request.QueryString["aliaspath"] + "";
				}
				return Convert.ToString(ViewState["HighlightedNodePath"]) + "";
			}
			set
			{
				ViewState["HighlightedNodePath"] = value;
			}
		}


		/// <summary>
		/// Indicates if friendly URLs should be rendered instead of direct links.
		/// </summary>
		[Category("Behavior"), DefaultValue(true), Description("Indicates if friendly URLs should be rendered instead of direct links.")]
		public bool UseFriendlyUrls
		{
			get
			{
				if (ViewState["UseFriendlyUrls"] == null)
				{
					return (ConfigurationManager.AppSettings["CMSUseFriendlyURLs"] + "").ToLower() != "false";
				}
				return Convert.ToBoolean(ViewState["UseFriendlyUrls"]);
			}
			set
			{
				ViewState["UseFriendlyUrls"] = value;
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
		/// Builds the tabs from the published menu items of the level unless the page has set them.
		/// </summary>
		protected override void OnPreRender(EventArgs e)
		{
			if (Tabs == null)
			{
				string path = SelectNodesPath;
				if (CommonControlFunctions.UseMultilingualSupport())
				{
					path = "/" + PreferredCultureCode + path;
				}
				string where = " (MenuItemHideInNavigation = 0 or MenuItemHideInNavigation IS NULL) ";
				if (SelectNodesWhere != "")
				{
					where += " AND (" + SelectNodesWhere + ") ";
				}
				DataSet ds = TreeProvider.SelectNodes(path, TreePathTypeEnum.AliasPath, "CMS.MenuItem", where, "MenuItemOrder, NodeName", 1, true);
				SetTabs(ds.Tables[0]);
			}
			base.OnPreRender(e);
		}


		/// <summary>
		/// Fills Tabs and SelectedTab from the menu item rows.
		/// </summary>
		/// <param name="items">Menu items</param>
		public void SetTabs(DataTable items)
		{
			string[,] tabs = new string[items.Rows.Count, 3];
			string highlighted = HighlightedNodePath.ToLower().Trim();
			for (int i = 0; i < items.Rows.Count; i++)
			{
				DataRow dr = items.Rows[i];
				string jsUrl = "";
				string nodePath = CommonControlFunctions.RemoveCultureFromAliasPath(Convert.ToString(dr["AliasPath"])).ToLower();
				tabs[i, 0] = HttpUtility.HtmlEncode(Convert.ToString(dr[((dr.Table.Columns["MenuItemCaption"] == null) || (dr["MenuItemCaption"] == DBNull.Value)) ? "NodeName" : "MenuItemCaption"]));
				tabs[i, 2] = CommonControlFunctions.GetMenuItemUrl(this, dr, UseFriendlyUrls, ref jsUrl);
				tabs[i, 1] = jsUrl;
				// The tab of the document itself or of its parent at this level is selected.
				if ((highlighted == nodePath) || highlighted.StartsWith(nodePath + "/"))
				{
					SelectedTab = i;
				}
			}
			Tabs = tabs;
		}

		#endregion
	}
}
