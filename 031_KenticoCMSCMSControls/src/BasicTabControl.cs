using System;
using System.ComponentModel;
using System.Text;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Kentico.CMS.CMSControls
{
	/// <summary>
	/// Row of tabs. Each tab is given by a row of Tabs: [i, 0] text, [i, 1] JavaScript run on click,
	/// [i, 2] URL (may be empty). Rows with no text are skipped.
	/// </summary>
	[ToolboxData("<{0}:BasicTabControl runat=server></{0}:BasicTabControl>")]
	public class BasicTabControl : WebControl
	{
		#region "Variables"

		private string[,] mTabs = null;

		#endregion


		#region "Properties"

		/// <summary>
		/// Tabs: [i, 0] text, [i, 1] JavaScript run on click, [i, 2] URL.
		/// </summary>
		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public string[,] Tabs
		{
			get
			{
				return mTabs;
			}
			set
			{
				mTabs = value;
			}
		}


		/// <summary>
		/// Index of the selected tab.
		/// </summary>
		[Category("Behavior"), DefaultValue(0), Description("Index of the selected tab.")]
		public int SelectedTab
		{
			get
			{
				return Convert.ToInt32(ViewState["SelectedTab"]);
			}
			set
			{
				ViewState["SelectedTab"] = value;
			}
		}


		/// <summary>
		/// Target frame of the tab URLs.
		/// </summary>
		[Category("Behavior"), DefaultValue(""), Description("Target frame of the tab URLs.")]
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
		/// Horizontal or vertical layout of the tabs.
		/// </summary>
		[Category("Appearance"), DefaultValue(TabControlLayoutEnum.Horizontal), Description("Layout of the tabs.")]
		public TabControlLayoutEnum TabControlLayout
		{
			get
			{
				return ViewState["TabControlLayout"] == null ? TabControlLayoutEnum.Horizontal : (TabControlLayoutEnum)ViewState["TabControlLayout"];
			}
			set
			{
				ViewState["TabControlLayout"] = value;
			}
		}

		#endregion


		#region "Methods"

		/// <summary>
		/// Registers the script that marks the clicked tab as selected.
		/// </summary>
		protected override void OnPreRender(EventArgs e)
		{
			base.OnPreRender(e);
			Page.ClientScript.RegisterClientScriptBlock(typeof(BasicTabControl), "SelectTab", "<script type=\"text/javascript\">\r\nfunction BasicTabControl_SelectTab(tableId, cell) {\r\n var cells = document.getElementById(tableId).getElementsByTagName('td');\r\n for (var i = 0; i < cells.length; i++) { if (cells[i].className == 'TabControlSelected') { cells[i].className = 'TabControl'; } }\r\n cell.className = 'TabControlSelected';\r\n}\r\n</script>\r\n");
		}


		/// <summary>
		/// Renders the tabs as cells of a table.
		/// </summary>
		protected override void RenderContents(HtmlTextWriter writer)
		{
			writer.Write(GetTabsHtml());
		}


		/// <summary>
		/// Returns the HTML table of the tabs.
		/// </summary>
		public string GetTabsHtml()
		{
			StringBuilder sb = new StringBuilder();
			string tableId = ClientID + "_tabs";
			sb.Append("<table id=\"" + tableId + "\" class=\"TabControlTable\" cellspacing=\"0\" cellpadding=\"0\">");
			if (TabControlLayout == TabControlLayoutEnum.Horizontal)
			{
				sb.Append("<tr>");
			}
			if (Tabs != null)
			{
				for (int i = 0; i <= Tabs.GetUpperBound(0); i++)
				{
					if (Tabs[i, 0] == null)
					{
						continue;
					}
					if (TabControlLayout == TabControlLayoutEnum.Vertical)
					{
						sb.Append("<tr>");
					}
					sb.Append("<td class=\"" + (i == SelectedTab ? "TabControlSelected" : "TabControl") + "\" onclick=\"BasicTabControl_SelectTab('" + tableId + "', this); " + HttpUtility.HtmlAttributeEncode(Tabs[i, 1] + "") + "\">");
					if ((Tabs.GetUpperBound(1) >= 2) && (Tabs[i, 2] + "" != ""))
					{
						sb.Append("<a href=\"" + HttpUtility.HtmlAttributeEncode(Tabs[i, 2]) + "\"" + (UrlTarget != "" ? " target=\"" + UrlTarget + "\"" : "") + " class=\"TabControlLink\">" + Tabs[i, 0] + "</a>");
					}
					else
					{
						sb.Append(Tabs[i, 0]);
					}
					sb.Append("</td>");
					if (TabControlLayout == TabControlLayoutEnum.Vertical)
					{
						sb.Append("</tr>");
					}
				}
			}
			if (TabControlLayout == TabControlLayoutEnum.Horizontal)
			{
				sb.Append("</tr>");
			}
			sb.Append("</table>");
			return sb.ToString();
		}

		#endregion
	}
}
