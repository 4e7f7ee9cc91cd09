using System;
using System.Data;
using System.Text;
using System.Web;
using System.Web.UI;

namespace Kentico.CMS.CMSControls
{
	/// <summary>
	/// Menu rendered as nested lists (UL/LI) of all the selected menu item levels, for menus styled by CSS.
	/// The items on the path to the highlighted document get the Highlighted classes.
	/// </summary>
	[ToolboxData("<{0}:CMSListMenu runat=server></{0}:CMSListMenu>")]
	public class CMSListMenu : CMSTreeMenu
	{
		/// <summary>
		/// Base of the CSS class names (CMSListMenuUL, CMSListMenuLI, CMSListMenuHighlightedLI,
		/// CMSListMenuLink, CMSListMenuLinkHighlighted), after the CSSPrefix of the level.
		/// </summary>
		protected virtual string ClassNameBase
		{
			get
			{
				return "CMSListMenu";
			}
		}


		/// <summary>
		/// Renders the lists.
		/// </summary>
		protected override void Render(HtmlTextWriter output)
		{
			this.EnableViewState = false;
			if (this.Context == null)
			{
				return;
			}
			if (this.DataSource == null)
			{
				this.DataSource = this.GetDataSource();
			}
			if ((this.DataSource == null) || (this.DataSource.Tables[0].Rows.Count == 0))
			{
				return;
			}
			// The rows are ordered by level, so the first row is on the top level.
			output.Write(this.GetListItems(Convert.ToInt32(this.DataSource.Tables[0].Rows[0]["ParentNodeID"]), 0));
		}


		/// <summary>
		/// Returns the list of the children of the node with their sublists.
		/// </summary>
		/// <param name="parentNodeId">Parent node ID</param>
		/// <param name="level">Level of the list, 0 for the top level</param>
		protected string GetListItems(int parentNodeId, int level)
		{
			DataRow[] rows = this.DataSource.Tables[0].Select("ParentNodeID = " + parentNodeId);
			if (rows.Length == 0)
			{
				return "";
			}
			string prefix = this.GetCSSPrefix(level) + this.ClassNameBase;
			StringBuilder sb = new StringBuilder();
			sb.Append("<ul class=\"" + prefix + "UL\"" + this.GetListAttributes(level) + ">");
			foreach (DataRow dr in rows)
			{
				string jsUrl = "";
				string url = CommonControlFunctions.GetMenuItemUrl(this, dr, this.UseFriendlyUrls, ref jsUrl);
				string nodePath = this.GetNodePath(dr).Trim().ToLower();
				string highlighted = this.HighlightedNodePath.Trim().ToLower();
				bool highlight = (nodePath != "") && ((highlighted == nodePath) || highlighted.StartsWith(nodePath + "/"));
				string caption = ((dr.Table.Columns["MenuItemCaption"] == null) || (dr["MenuItemCaption"] == DBNull.Value)) ? Convert.ToString(dr["NodeName"]) : Convert.ToString(dr["MenuItemCaption"]);

				sb.Append("<li class=\"" + prefix + (highlight ? "HighlightedLI" : "LI") + "\"" + this.GetItemAttributes(level) + ">");
				sb.Append("<a href=\"" + HttpUtility.UrlPathEncode(url) + "\" class=\"" + prefix + (highlight ? "LinkHighlighted" : "Link") + "\"");
				if (this.UrlTarget != "")
				{
					sb.Append(" target=\"" + this.UrlTarget + "\"");
				}
				if (jsUrl != "")
				{
					sb.Append(" onclick=\"" + jsUrl + "\"");
				}
				sb.Append(">" + HttpUtility.HtmlEncode(caption) + "</a>");
				sb.Append(this.GetListItems(Convert.ToInt32(dr["NodeID"]), level + 1));
				sb.Append("</li>");
			}
			sb.Append("</ul>");
			return sb.ToString();
		}


		/// <summary>
		/// Path of the node of the type of SelectNodesPathType, the alias path without the culture.
		/// </summary>
		/// <param name="dr">Node row</param>
		protected string GetNodePath(DataRow dr)
		{
			switch (this.SelectNodesPathType)
			{
				case Kentico.CMS.TreeEngine.TreePathTypeEnum.IDPath:
					return Convert.ToString(dr["IDPath"]);
				case Kentico.CMS.TreeEngine.TreePathTypeEnum.NamePath:
					return Convert.ToString(dr["NamePath"]);
				default:
					return CommonControlFunctions.RemoveCultureFromAliasPath(Convert.ToString(dr["AliasPath"]));
			}
		}


		/// <summary>
		/// Extra attributes of the UL of the level.
		/// </summary>
		protected virtual string GetListAttributes(int level)
		{
			return "";
		}


		/// <summary>
		/// Extra attributes of the LI of the level.
		/// </summary>
		protected virtual string GetItemAttributes(int level)
		{
			return "";
		}
	}
}
