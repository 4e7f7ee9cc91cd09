using System.Data;
using System.IO;

using Kentico.CMS.TreeEngine;
using System;
using System.Configuration;
using System.ComponentModel;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Text;


namespace Kentico.CMS.CMSControls
{
	/// <summary>
	/// Menu web control. Provides option to display various menu styles using stylesheets definition.
	/// </summary>
	[DefaultProperty("Text"), ToolboxData("<{0}:CMSTreeMenu runat=server></{0}:CMSTreeMenu>")]
	public class CMSTreeMenu : WebControl
	{

		#region "Variables"

		protected TreeProvider mTree = null;
		protected DataSet mDataSource = null;
		protected string[] mCSSPrefixes = null;

		#endregion


		#region "Properties"

		/// <summary>
		/// If true, alternating styles will be used. Alternating item's CSS class has "Alt" postfix.
		/// </summary>
		[Category("Behavior"), DefaultValue(false), Description("Indicates if alternating styles should be used. If set to true, the CSS class of the alternating item has Alt postfix.")]
		public bool UseAlternatingStyles
		{
			get
			{
				if (this.ViewState["UseAlternatingStyles"] == null)
				{
					this.ViewState["UseAlternatingStyles"] = false;
				}
				return System.Convert.ToBoolean(this.ViewState["UseAlternatingStyles"]);
			}
			set
			{
				this.ViewState["UseAlternatingStyles"] = value;
			}
		}

		/// <summary>
		/// Allows to specify UserID of the current user. If the value is 0 (default value) no permissions are checked.
		/// Otherwise only nodes for which the user has read permission are displayed.
		/// </summary>
		[Category("Behavior"), DefaultValue(0), Description("Allows you to specify the UserID of the current user. If the value is 0 (default value) no permissions are checked. Otherwise, only nodes for which the user has read permission are displayed.")]
		public int CheckPermissionsForUserID
		{
			get
			{
				if (this.ViewState["CheckPermissionsForUserID"] == null)
				{
					this.ViewState["CheckPermissionsForUserID"] = 0;
				}
				return System.Convert.ToInt32(this.ViewState["CheckPermissionsForUserID"]);
			}
			set
			{
				this.ViewState["CheckPermissionsForUserID"] = value;
			}
		}

		/// <summary>
		/// Code of standard CMSMenu css class. You can also use more values separated with semicolon (;) for particular levels.
		/// </summary>
		[Category("Behavior"), DefaultValue(""), Description("Specifies prefix of standard CMSMenu CSS classes. You can also use several values separated with semicolon (;) for particular levels.")]
		public string CSSPrefix
		{
			get
			{
				if (this.ViewState["CSSPrefix"] == null)
				{
					this.ViewState["CSSPrefix"] = "";
				}
				return System.Convert.ToString(this.ViewState["CSSPrefix"]);
			}
			set
			{
				this.ViewState["CSSPrefix"] = value;
			}
		}

		/// <summary>
		/// If true, collapses selected section of menu, when clicked.
		/// </summary>
		[Category("Behavior"), DefaultValue(false), Description("Indicates if the selected section of menu should be collapsed when it's clicked.")]
		public bool CollapseSelectedNodeOnClick
		{
			get
			{
				if (this.ViewState["CollapseSelectedNodeOnClick"] == null)
				{
					this.ViewState["CollapseSelectedNodeOnClick"] = false;
				}
				return System.Convert.ToBoolean(this.ViewState["CollapseSelectedNodeOnClick"]);
			}
			set
			{
				this.ViewState["CollapseSelectedNodeOnClick"] = value;
			}
		}

		/// <summary>
		/// If true, indent spaces are generated in the hyperlink otherwise it is placed just before it. It applies only when you don't use images in the menu.
		/// </summary>
		[Category("Behavior"), DefaultValue(false), Description("Indicates if indentation spaces should be generated inside hyperlink (true) or outside (false). This applies only when you do not use images in the menu.")]
		public bool GenerateIndentationInsideLink
		{
			get
			{
				if (this.ViewState["GenerateIndentationInsideLink"] == null)
				{
					this.ViewState["GenerateIndentationInsideLink"] = false;
				}
				return System.Convert.ToBoolean(this.ViewState["GenerateIndentationInsideLink"]);
			}
			set
			{
				this.ViewState["GenerateIndentationInsideLink"] = value;
			}
		}

		/// <summary>
		/// IF true, only one outer link will be generated for each menu item.
		/// </summary>
		[Category("Behavior"), DefaultValue(false), Description("Indicates if only one outer link should be generated per each menu item.")]
		public bool GenerateOnlyOuterLink
		{
			get
			{
				if (this.ViewState["GenerateOnlyOuterLink"] == null)
				{
					this.ViewState["GenerateOnlyOuterLink"] = false;
				}
				return System.Convert.ToBoolean(this.ViewState["GenerateOnlyOuterLink"]);
			}
			set
			{
				this.ViewState["GenerateOnlyOuterLink"] = value;
			}
		}

		/// <summary>
		/// If true, the highlighted item will be displayed as link.
		/// </summary>
		[Category("Behavior"), DefaultValue(false), Description("Indicates if the highlighted item should be displayed as a link.")]
		public bool DisplayHighlightedItemAsLink
		{
			get
			{
				if (this.ViewState["DisplayHighlightedItemAsLink"] == null)
				{
					this.ViewState["DisplayHighlightedItemAsLink"] = false;
				}
				return System.Convert.ToBoolean(this.ViewState["DisplayHighlightedItemAsLink"]);
			}
			set
			{
				this.ViewState["DisplayHighlightedItemAsLink"] = value;
			}
		}

		/// <summary>
		/// OnMouseOutScript script for menu items.
		/// </summary>
		[Category("Behavior"), DefaultValue(""), Description("OnMouseOutScript script for menu items.")]
		public string OnMouseOutScript
		{
			get
			{
				return System.Convert.ToString(this.ViewState["OnMouseOutScript"]) + "";
			}
			set
			{
				this.ViewState["OnMouseOutScript"] = value;
			}
		}


		/// <summary>
		/// OnMouseOverScript script for menu items.
		/// </summary>
		[Category("Behavior"), DefaultValue(""), Description("OnMouseOver script for menu items.")]
		public string OnMouseOverScript
		{
			get
			{
				return System.Convert.ToString(this.ViewState["OnMouseOverScript"]) + "";
			}
			set
			{
				this.ViewState["OnMouseOverScript"] = value;
			}
		}


		/// <summary>
		/// Code of the preferred culture. If it's not specified it's read from session variable CMSPreferredCulture and then from configuration key CMSDefaultCultureCode.
		/// </summary>
		[Category("Behavior"), DefaultValue(""), Description("Code of the preferred culture (en-us, fr-fr, etc.). If it's not specified, it is read from the CMSPreferredCulture session variable and then from the CMSDefaultCultureCode configuration key.")]
		public string PreferredCultureCode
		{
			get
			{
				if (this.Context != null)
				{
					return CommonControlFunctions.GetPreferredCultureCode(this.ViewState);
				}
				else
				{
					return System.Convert.ToString(this.ViewState["PreferredCultureCode"]);
				}
			}
			set
			{
				this.ViewState["PreferredCultureCode"] = value;
			}
		}


		/// <summary>
		/// Indicates whether the results should be combined with default language versions in case the translated version is not available.
		/// </summary>
		[Category("Behavior"), DefaultValue(false), Description("Indicates if the results should be combined with default language versions in case the translated version is not available.")]
		public bool CombineWithDefaultCulture
		{
			get
			{
				if (this.ViewState["CombineWithDefaultCulture"] == null)
				{
					// The setting matters only when no value was set explicitly. Only "true", with
					// case and spaces ignored, turns it on.
					if ((System.Configuration.ConfigurationManager.AppSettings["CMSCombineWithDefaultCulture"] + "").Trim().ToLower() == "true")
					{
						this.ViewState["CombineWithDefaultCulture"] = true;
					}
					else
					{
						this.ViewState["CombineWithDefaultCulture"] = false;
					}
				}
				return System.Convert.ToBoolean(this.ViewState["CombineWithDefaultCulture"]);
			}

			set
			{
				this.ViewState["CombineWithDefaultCulture"] = value;
			}
		}

		
		/// <summary>
		/// Class names which one the selected items should have, separate by semicolon (;). If none is specified menuitem is used in the class name.
		/// </summary>
		[Category("Behavior"), DefaultValue(true), Description("Names of the class to be selected, separated with semicolon (;). If no value is specified, class cms.menuitem is used instead.")]
		public string SelectNodesClassNames
		{
			get
			{
				if (this.ViewState["SelectNodesClassNames"] == null)
				{
					this.ViewState["SelectNodesClassNames"] = "";
				}
				return Microsoft.VisualBasic.Strings.Trim(System.Convert.ToString(this.ViewState["SelectNodesClassNames"]) + "");
			}
			set
			{
				this.ViewState["SelectNodesClassNames"] = value;
			}
		}

		/// <summary>
		/// Encode URLS to alias paths or use direct link. If not specified from the AppSettings CMSUseFriendlyURLs is used.
		/// </summary>
		[Category("Behavior"), DefaultValue(true), Description("Indicates if friendly URLs should be rendered instead of direct links.")]
		public bool UseFriendlyUrls
		{
			get
			{
				if (this.ViewState["UseFriendlyUrls"] == null)
				{
					// Friendly URLs are on unless CMSUseFriendlyURLs is exactly "false", ignoring
					// case. A missing key counts as on.
					if (Microsoft.VisualBasic.Strings.LCase(System.Configuration.ConfigurationManager.AppSettings["CMSUseFriendlyURLs"] + "") == "false")
					{
						this.ViewState["UseFriendlyUrls"] = false;
					}
					else
					{
						this.ViewState["UseFriendlyUrls"] = true;
					}
				}
				return System.Convert.ToBoolean(this.ViewState["UseFriendlyUrls"]);
			}
			set
			{
				this.ViewState["UseFriendlyUrls"] = value;
			}
		}


		/// <summary>
		/// Count of indentation spaces. It's number of spaces that will be placed before one menu level in the menu.
		/// </summary>
		[Category("Appearance"), DefaultValue(1), Description("Indentation of menu item levels. Number of spaces that will be placed before each level of menu items.")]
		public int Indentation
		{
			get
			{
				// The default of 1 is stored only when there is a context. Otherwise the value
				// stays null and converts to 0.
				if ((this.ViewState["Indentation"] == null) & (this.Context != null))
				{
					this.ViewState["Indentation"] = 1;
				}
				return System.Convert.ToInt32(this.ViewState["Indentation"]);
			}
			set
			{
				this.ViewState["Indentation"] = value;
			}
		}


		/// <summary>
		/// Path to the nodes that contain menu items.
		/// </summary>
		[Category("Behavior"), DefaultValue("/%"), Description("Path to the nodes that contain menu items.")]
		public string SelectNodesPath
		{
			get
			{
				// An empty or missing path falls back to "/%", which selects all nodes under the
				// root. The base alias path is added on every read.
				if ((this.ViewState["SelectNodesPath"] == null) || (System.Convert.ToString(this.ViewState["SelectNodesPath"]) + "" == ""))
				{
					if (this.Context != null)
					{
						this.ViewState["SelectNodesPath"] = "/%";
					}
				}
				return CommonControlFunctions.AddBaseAliasPath(System.Convert.ToString(this.ViewState["SelectNodesPath"]));
			}
			set
			{
				this.ViewState["SelectNodesPath"] = value;
			}
		}


		/// <summary>
		/// Type of the path to the nodes that contain menu items.
		/// </summary>
		[Category("Behavior"), DefaultValue(TreeEngine.TreePathTypeEnum.Alias), Description("Path type.")]
		public TreePathTypeEnum SelectNodesPathType
		{
			get
			{
				if (this.ViewState["SelectNodesPathType"] == null)
				{
					this.ViewState["SelectNodesPathType"] = TreePathTypeEnum.Alias;
				}
				return (TreePathTypeEnum)this.ViewState["SelectNodesPathType"];
			}
			set
			{
				this.ViewState["SelectNodesPathType"] = value;
			}
		}


		/// <summary>
		/// Where condition of the node. If not used, all nodes are returned based on the document path/type/class name,etc.
		/// </summary>
		[Category("Behavior"), DefaultValue(""), Description("Where condition.")]
		public string SelectNodesWhere
		{
			get
			{
				return Microsoft.VisualBasic.Strings.Trim(System.Convert.ToString(this.ViewState["SelectNodesWhere"]) + "");
			}
			set
			{
				this.ViewState["SelectNodesWhere"] = value;
			}
		}

		/// <summary>
		/// Maximum relative node level to be returned. Value 1 means that only the node itself will be returned. Use -1 for unlimited recurrence (default).
		/// </summary>
		[Category("Behavior"), DefaultValue(-1), Description("Maximum relative node level to be returned. Value 1 returns only the node itself. Use -1 for unlimited recurrence.")]
		public int SelectNodesMaxRelativeLevel
		{
			get
			{
				if (this.ViewState["SelectNodesMaxRelativeLevel"] == null)
				{
					this.ViewState["SelectNodesMaxRelativeLevel"] = -1;
				}
				return System.Convert.ToInt32(this.ViewState["SelectNodesMaxRelativeLevel"]);
			}
			set
			{
				this.ViewState["SelectNodesMaxRelativeLevel"] = value;
			}
		}


		/// <summary>
		/// Minutes content is cached at server for. Zero value means content is not cached.
		/// </summary>
		[Category("Behavior"), DefaultValue(0), Description("Number of minutes the retrieved content is cached for. Zero indicates that the content will not be cached.")]
		public int CacheMinutes
		{
			get
			{
				if (this.ViewState["CacheMinutes"] == null)
				{
					if (System.Configuration.ConfigurationManager.AppSettings["CMSCacheMinutes"] + "" != "")
					{
						this.ViewState["CacheMinutes"] = System.Configuration.ConfigurationManager.AppSettings["CMSCacheMinutes"];
					}
					else
					{
						this.ViewState["CacheMinutes"] = 0;
					}
				}
				return System.Convert.ToInt32(this.ViewState["CacheMinutes"]);
			}
			set
			{
				this.ViewState["CacheMinutes"] = value;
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
				return System.Convert.ToString(this.ViewState["CacheItemName"]);
			}
			set
			{
				this.ViewState["CacheItemName"] = value;
			}
		}


		/// <summary>
		/// TreeProvider is used to get information from database.
		/// </summary>
		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public TreeProvider TreeProvider
		{
			get
			{
				if (mTree == null)
				{
					mTree = new TreeProvider();
					// The culture setting is copied only when the provider is created here. An
					// assigned provider keeps its own setting.
					mTree.CombineWithDefaultCulture = this.CombineWithDefaultCulture;
				}
				return mTree;
			}
			set
			{
				mTree = value;
			}
		}


		/// <summary>
		/// DataSource is used to get data. If not set, TreeProvider is used to get data.
		/// </summary>
		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)] 
		public DataSet DataSource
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
		/// If URL for items is set, this property specifies target frame for all URLS.
		/// </summary>
        [Category("Behavior"), DefaultValue(""), Description("If URL for menu items is set, this property specifies target frame for all URLs.")]
		public string UrlTarget
		{
			get
			{
				return System.Convert.ToString(this.ViewState["UrlTarget"]) + "";
			}
			set
			{
				this.ViewState["UrlTarget"] = value;
			}
		}


		/// <summary>
		/// Path of the item that'll be highlighted like it was selected. THe path type must be the same as path of nodes in the menu. If you omit this value, the control automatically uses the current alias path from the aliaspath querystring parameter.
		/// </summary>
		[Category("Behavior"), Description("Path of the item that will be highlighted like it was selected. The path type must be the same as SelectNodesPathType. If you omit this value, the control automatically uses the current alias path from the aliaspath querystring parameter.")]
		public string HighlightedNodePath
		{
			get
			{
				// A blank value is replaced from the aliaspath query string and stored, so it is
				// read from the query string once per request.
				if ((this.ViewState["HighlightedNodePath"] == null) || (Microsoft.VisualBasic.Strings.Trim(System.Convert.ToString(this.ViewState["HighlightedNodePath"]) + "") + "" == ""))
				{
					if (this.Context != null)
					{
						this.ViewState["HighlightedNodePath"] = this.Page.Request.QueryString["aliaspath"];
					}
				}
				return System.Convert.ToString(this.ViewState["HighlightedNodePath"]) + "";
			}
			set
			{
				this.ViewState["HighlightedNodePath"] = value;
			}
		}


		/// <summary>
		/// URL address of the image displayed next to menu items. It may start with ~/ representing the current virtual directory.
		/// </summary>
		[Category("Appearance"), Description("URL address of the image that is displayed next to menu items. It may start with ~/ representing the current virtual directory.")]
		public string MenuItemImageUrl
		{
			get
			{
				return System.Convert.ToString(this.ViewState["MenuItemImageUrl"]);
			}
			set
			{
				this.ViewState["MenuItemImageUrl"] = value;
			}
		}


		/// <summary>
		/// URL address of the image displayed next to open menu items. It may start with ~/ representing the current virtual directory.
		/// </summary>
		[Category("Appearance"), Description("URL address of the image that is displayed next to open menu items. It may start with ~/ representing the current virtual directory.")]
		public string MenuItemOpenImageUrl
		{
			get
			{
				return System.Convert.ToString(this.ViewState["MenuItemOpenImageUrl"]);
			}
			set
			{
				this.ViewState["MenuItemOpenImageUrl"] = value;
			}
		}


		/// <summary>
		/// Cell spacing of the table representing menu.
		/// </summary>
		[Category("Appearance"), Description("Cell spacing of the table representing menu.")]
		public int CellSpacing
		{
			get
			{
				if (this.ViewState["CellSpacing"] == null)
				{
					this.ViewState["CellSpacing"] = 0;
				}
				return System.Convert.ToInt32(this.ViewState["CellSpacing"]);
			}
			set
			{
				this.ViewState["CellSpacing"] = value;
			}
		}


		/// <summary>
		/// Cell padding of the table representing menu.
		/// </summary>
		[Category("Appearance"), Description("Cell padding of the table representing menu.")]
		public int CellPadding
		{
			get
			{
				if (this.ViewState["CellPadding"] == null)
				{
					this.ViewState["CellPadding"] = 0;
				}
				return System.Convert.ToInt32(this.ViewState["CellPadding"]);
			}
			set
			{
				this.ViewState["CellPadding"] = value;
			}
		}


		#endregion


		#region "Methods"

		/// <summary>
		/// Renders control's contents to output
		/// </summary>
		/// <param name="output">HTML writer</param>
		protected override void Render(HtmlTextWriter output)
		{
			DataRow dr = null;
			
			int currentLevel = 0;
			
			// Nodes processed on upper level. Search for unique nodes.
			string processedNodes = ",";

			// View state is disabled
			this.EnableViewState = false;

			// Without an HTTP context there is no request, cache or query string to work with, so
			// nothing is written.
			if (this.Context == null)
			{
				return;
			}

			if (this.DataSource == null)
			{
				// A DataSet assigned from outside takes precedence, and database or cache data is
				// loaded only when none was set. After loading, it stays on the control for the
				// recursive GetItems calls.
				this.DataSource = this.GetDataSource();
			}
			if (this.DataSource == null)
			{
				return;
			}

			// Write surrounding table with controls
			output.Write("<table class=\"" + this.GetCSSPrefix(0) + "CMSTreeMenuTable\" cellspacing=\"" + this.CellSpacing + "\" cellpadding=\"" + this.CellPadding + "\">");

			// Get first level of items and starts recursion
			if (this.DataSource.Tables[0].Rows.Count > 0)
			{
				// Taking the level from the first row makes the shallowest returned level the root
				// of the menu, whatever its absolute depth.
				currentLevel = System.Convert.ToInt32(this.DataSource.Tables[0].Rows[0]["NodeLevel"]);
				foreach (DataRow tempDr in this.DataSource.Tables[0].Rows)
				{
					dr = tempDr;
					if (System.Convert.ToInt32(dr["NodeLevel"]) != currentLevel)
					{
						break;
					}
					// processedNodes holds parent IDs wrapped in commas, for example ",12,40,", so
					// that searching for ",4," cannot match inside "40". Each parent is rendered
					// only once even when it has several top-level children.
					if (Microsoft.VisualBasic.Strings.InStr(processedNodes, "," + System.Convert.ToInt32(dr["ParentNodeID"]) + ",", Microsoft.VisualBasic.CompareMethod.Binary) == 0)
					{
						// GetItems renders every child of this parent at once and recurses into
						// the highlighted branch, so one call emits the whole subtree for this
						// parent.
						output.Write(this.GetItems(System.Convert.ToInt32(dr["ParentNodeID"]), 0));
						processedNodes = processedNodes + System.Convert.ToInt32(dr["ParentNodeID"]) + ",";
					}
				}
			}

			// Write table close element
			output.Write("</table>");
		}


		/// <summary>
		/// Returns one level of menu items
		/// </summary>
		/// <param name="parentNodeId">Parent node database identificator</param>
		/// <param name="indentLevel">Indent level</param>
		protected string GetItems(int parentNodeId, int indentLevel)
		{
			DataRow dr = null;

			// Generated menu items
			StringBuilder sb = new StringBuilder();

			// Link code of the current item
			StringBuilder menuItemTemplate = new StringBuilder();
			
			// Current item URL
			string url = null;

			// Current node path
			string nodePath = null;
			
			// Indentation HTML code
			string indentation = "";

			// Create level indent
			for (int i = 0; i <= indentLevel - 1; i++)
			{
				// Each level adds Indentation non-breaking spaces. With Indentation = 2 and
				// indentLevel = 3, that gives 6 "&nbsp;". When indentLevel is 0 the result is
				// empty.
				for (int j = 1; j <= this.Indentation; j++)
				{
					indentation = indentation + "&nbsp;";
				}
			}
			
			// Get child items
			DataRow[] childrenRows = this.DataSource.Tables[0].Select("parentNodeID = " + parentNodeId);
			
			//  Create all menu items
			for (int n = 0; n <= childrenRows.GetUpperBound(0); n++)
			{
				// Alternating item suffix
				string alternatingSuffix =null;
				if (this.UseAlternatingStyles)
				{
					// Odd positions among siblings receive the "Alt" suffix. When alternating
					// styles are off, the suffix stays null, and null appends as an empty string.
					if (n % 2 == 1)
					{
						alternatingSuffix = "Alt";
					}
					else
					{
						alternatingSuffix = "";
					}
				}

				// JavaScript URL address
				string JSUrl = "";

				// Indicates whether node is highlighted
				bool highLight = false;
				
				// Indicates whether highlighted item is still selected (itself, not inner item) after clicked "CollapseSelectedNodeOnClick".
				bool highLightAndSelected = false;
				
				// Menu item image URL
				string imgUrl = "";

				// Current row
				dr = childrenRows[n];

				// Current path in appropriate type
				switch (this.SelectNodesPathType)
				{
					case TreePathTypeEnum.ID:
						nodePath = System.Convert.ToString(dr["IDPath"]);
						break;
					case TreePathTypeEnum.Alias:
						// Remove language code from alias path to mix personalized menus
						nodePath = CommonControlFunctions.RemoveCultureFromAliasPath(System.Convert.ToString(dr["AliasPath"]));
						break;
					case TreePathTypeEnum.Name:
						nodePath = System.Convert.ToString(dr["NamePath"]);
						break;
					default:
						break;
				}

				// Highlight path
				if (Microsoft.VisualBasic.Strings.LCase(Microsoft.VisualBasic.Strings.Trim(this.HighlightedNodePath)).StartsWith(Microsoft.VisualBasic.Strings.LCase(Microsoft.VisualBasic.Strings.Trim(nodePath + "/"))))
				{
					highLight = true;
				}
                
				// An exact match marks the item itself as selected, not just as an ancestor on the
				// highlighted branch.
				if (Microsoft.VisualBasic.Strings.LCase(Microsoft.VisualBasic.Strings.Trim(nodePath)) == Microsoft.VisualBasic.Strings.LCase(Microsoft.VisualBasic.Strings.Trim(this.HighlightedNodePath)))
				{
					highLightAndSelected = true;
					highLight = true;
				}
				else if ((highLight) && (this.DataSource.Tables[0].Select("parentnodeid = " + System.Convert.ToString(dr["NodeID"])).GetUpperBound(0) == -1))
				{
					// Selected item without childs
					highLightAndSelected = true;
				}
                
				// The row's onclick toggles the nested table whose id is built the same way in the
				// nested-table block further down. The ID and IDPath have to produce the same
				// string in both places.
				if (highLightAndSelected & this.CollapseSelectedNodeOnClick)
				{
					// Special event handlers to allow item expand / unexpand
					sb.Append("<tr onclick=\"javascript:if (document.getElementById('");
					sb.Append(this.ID);
					sb.Append("_sub_");
					sb.Append(System.Convert.ToString(dr["IDPath"]));
					sb.Append("').style.display=='none') { document.getElementById('");
					sb.Append(this.ID);
					sb.Append("_sub_");
					sb.Append(System.Convert.ToString(dr["IDPath"]));
					sb.Append("').style.display='block'; } else { document.getElementById('");
					sb.Append(this.ID);
					sb.Append("_sub_");
					sb.Append(System.Convert.ToString(dr["IDPath"]));
					sb.Append("').style.display='none';}\">");
				}
				else
				{
					sb.Append("<tr>");
				}

				// Item class
				if (highLightAndSelected)
				{
					sb.Append("<td class=\"" + this.GetCSSPrefix(indentLevel) + "CMSTreeMenuSelectedItem\"");
				}
				else
				{
					sb.Append("<td class=\"" + this.GetCSSPrefix(indentLevel) + "CMSTreeMenuItem" + alternatingSuffix + "\"");
				}

				// Mouse over / out script
				if (System.Convert.ToString(this.OnMouseOutScript) + "" != "")
				{
					// Resolve OnMouseOutScript
					sb.Append(" OnMouseOut=\"" + CommonControlFunctions.ResolveMacros(this.OnMouseOutScript, dr) + "\"");
				}
				if (System.Convert.ToString(this.OnMouseOverScript) + "" != "")
				{
					// Resolve OnMouseOverScript
					sb.Append(" OnMouseOver=\"" + CommonControlFunctions.ResolveMacros(this.OnMouseOverScript, dr) + "\"");
				}
				sb.Append(">");


				// Get image
				if ((System.Convert.ToString(this.MenuItemImageUrl) + "" != "") & (!highLight))
				{
					imgUrl = this.MenuItemImageUrl;
				}
				if ((System.Convert.ToString(this.MenuItemOpenImageUrl) + "" != "") & (highLight))
				{
					imgUrl = this.MenuItemOpenImageUrl;
				}

				url = CommonControlFunctions.GetMenuItemUrl(this, dr, this.UseFriendlyUrls, ref JSUrl);

				// Link code (use span to display as highlighted text)
				if ((highLightAndSelected) & (!this.DisplayHighlightedItemAsLink))
				{
					// Button as span if selected
					menuItemTemplate.Length = 0;
					menuItemTemplate.Append("<span ");
					// CSS class
					if (highLightAndSelected)
					{
						menuItemTemplate.Append("class=\"");
						menuItemTemplate.Append(this.GetCSSPrefix(indentLevel));
						menuItemTemplate.Append("CMSTreeMenuSelectedLink\"");
					}
					else
					{
						menuItemTemplate.Append("class=\"");
						menuItemTemplate.Append(this.GetCSSPrefix(indentLevel));
						menuItemTemplate.Append("CMSTreeMenuLink");
						menuItemTemplate.Append(alternatingSuffix);
						menuItemTemplate.Append("\"");
					}
				}
				else
				{
					// Link item
					menuItemTemplate.Length = 0;
					menuItemTemplate.Append("<a href=\"");
					menuItemTemplate.Append(HttpUtility.UrlPathEncode(url));
					menuItemTemplate.Append("\" ");

					// CSS class
					if (highLightAndSelected)
					{
						menuItemTemplate.Append("class=\"");
						menuItemTemplate.Append(this.GetCSSPrefix(indentLevel));
						menuItemTemplate.Append("CMSTreeMenuSelectedLink\"");
					}
					else
					{
						menuItemTemplate.Append("class=\"");
						menuItemTemplate.Append(this.GetCSSPrefix(indentLevel));
						menuItemTemplate.Append("CMSTreeMenuLink");
						menuItemTemplate.Append(alternatingSuffix);
						menuItemTemplate.Append("\"");
					}
					
					// Target frame if any specified
					if (System.Convert.ToString(this.UrlTarget) + "" != "")
					{
						menuItemTemplate.Append("target=\"");
						// No space is written after the class attribute, so a target attribute
						// would follow the closing quote directly.
						menuItemTemplate.Append(this.UrlTarget);
						menuItemTemplate.Append("\"");
					}
				}

				// JavaScript onclick handler
				if (System.Convert.ToString(JSUrl) + "" != "")
				{
					menuItemTemplate.Append(" onclick=\"");
					menuItemTemplate.Append(JSUrl);
					menuItemTemplate.Append("\" ");
				}

				// Close "a" tag
				menuItemTemplate.Append(">");

				// Indent before the image outside of link
				if ((System.Convert.ToString(imgUrl) + "" != "") & (!this.GenerateIndentationInsideLink))
				{
					sb.Append(indentation);
				}
				if (this.GenerateIndentationInsideLink & this.GenerateOnlyOuterLink)
				{
					menuItemTemplate.Append(indentation);
				}

				// If image is available next to menu item
				if (System.Convert.ToString(imgUrl) + "" != "")
				{
					// If image URL starts ~/ -> resolve virtual directory path
					if (imgUrl.StartsWith("~/"))
					{
						imgUrl = this.ResolveUrl(imgUrl);
					}

					sb.Append(menuItemTemplate.ToString());
					// inside of link
					if (this.GenerateIndentationInsideLink)
					{
						sb.Append(indentation);
					}
					// Image
					sb.Append("<img border=\"0\" src=\"" + imgUrl + "\" />");

					if ((highLightAndSelected) & (!this.DisplayHighlightedItemAsLink))
					{
						// Hidden link
						if (!this.GenerateOnlyOuterLink)
						{
							sb.Append("</span>");
						}
						// Close image and add space
						sb.Append("&nbsp;");
					}
					else
					{
						if (!this.GenerateOnlyOuterLink)
						{
							sb.Append("</a>");
						}
						// Close image and add space
						sb.Append("&nbsp;");
					}
				}
				else
				{
					// Indent
					if (this.GenerateIndentationInsideLink)
					{
						menuItemTemplate.Append(indentation);
					}
					else
					{
						// Inserting at position 0 places the spaces before the opening tag, which
						// puts them outside the link.
						menuItemTemplate.Insert(0, indentation);
					}
				}

				// With GenerateOnlyOuterLink and an image, the opening tag was already written
				// before the image and its inner close was skipped. Writing it again here would
				// open a second link.
				if (!(this.GenerateOnlyOuterLink & System.Convert.ToString(imgUrl) + "" != ""))
				{
					sb.Append(menuItemTemplate.ToString());
				}

				// Node caption
				if ((dr.Table.Columns["MenuItemCaption"] == null) || (dr["MenuItemCaption"] == System.DBNull.Value))
				{
					// Node name
					sb.Append(HttpUtility.HtmlEncode(System.Convert.ToString(dr["NodeName"])));
				}
				else
				{
					// Node caption
					sb.Append(HttpUtility.HtmlEncode(System.Convert.ToString(dr["MenuItemCaption"])));
				}
				
				// Close tags
				if ((highLightAndSelected) & (!this.DisplayHighlightedItemAsLink))
				{
					sb.Append("</span>" );
				}
				else
				{
					sb.Append("</a>" );
				}

				sb.Append("</td></tr>" );

				// Render nested table with childs
				string expandedBlock = this.GetItems(System.Convert.ToInt32(dr["NodeID"]), indentLevel + 1);
				if (highLight & !(expandedBlock == null))
				{
					// Selected nested menu
					if (this.CollapseSelectedNodeOnClick)
					{
						// The id must match the one the onclick handler looks up. The wrapper is
						// emitted only when collapsing is on.
						sb.Append("<tr><td class=\"" + this.GetCSSPrefix(indentLevel) + "CMSTreeMenuItem" + alternatingSuffix + "\"><table cellpadding=\"0\" cellspacing=\"0\" class=\"" + this.GetCSSPrefix(indentLevel) + "CMSTreeMenuNestedTable\" id=\"" + this.ID + "_sub_" + System.Convert.ToString(dr["IDPath"]) + "\">");
					}
					sb.Append(System.Convert.ToString(expandedBlock));
					if (this.CollapseSelectedNodeOnClick)
					{
						sb.Append("</table></td></tr>");
					}
				}
			}
			return sb.ToString();
		}


		/// <summary>
		/// Returns cached or current data source
		/// </summary>
		protected DataSet GetDataSource()
		{
			DataSet result = null;
			string cachekey = null;

			// Values are not cached
			if (this.CacheMinutes == 0)
			{
				// Get menu items from database
				result = this.GetMenuItems();
			}
			else
			{
				if (System.Convert.ToString(this.CacheItemName) + "" == "")
				{
					// Default cache item name
					cachekey = this.Context.Request.Url + "|" + CommonControlFunctions.GetPreferredCulture() + "|" + this.ClientID + "|" + this.CheckPermissionsForUserID;
				}
				else
				{
					cachekey = this.CacheItemName;
				}
				// Data not found in cache - Try to get data from database
				if (this.Context.Cache[cachekey] == null)
				{
					// Get results from database
					result = this.GetMenuItems();
					if (result != null)
					{
						// The expiry is absolute, CacheMinutes from now, with no sliding renewal.
						// A null result is not cached, so it is fetched again on the next request.
						this.Context.Cache.Insert(cachekey, result, null, Microsoft.VisualBasic.DateAndTime.Now.AddMinutes(this.CacheMinutes), System.Web.Caching.Cache.NoSlidingExpiration);
					}
				}
				else
				{
					// Value read from cache
					result = (DataSet)this.Context.Cache[cachekey];
				}
			}
			return result;
		}


		/// <summary>
		/// Gets menu items from DB using current settings
		/// </summary>
		protected DataSet GetMenuItems()
		{
			string[] classnames = null;
			string classnamesString = null;
			string where = null;
			string itemsPath = null;

			DataSet results = null;

			where = " (Published = 1) ";

			// Get the items path - for proper language support
			itemsPath = this.SelectNodesPath;
			// Add culture code if multilingual support is activated
			if ((this.SelectNodesPathType == TreePathTypeEnum.Alias) & (CommonControlFunctions.UseMultilingualSupport()))
			{
				// Alias paths are stored with a leading culture segment when multilingual support
				// is on. For example, "/%" becomes "/en-us/%".
				itemsPath = "/" + this.PreferredCultureCode + itemsPath;
			}
			// Create where condition
			if (System.Convert.ToString(Microsoft.VisualBasic.Strings.Trim(System.Convert.ToString(this.SelectNodesClassNames) + "")) + "" != "")
			{
				// Create class names where condition
				classnames = Microsoft.VisualBasic.Strings.Split(this.SelectNodesClassNames, ";", -1, Microsoft.VisualBasic.CompareMethod.Binary);
				for (int i = 0; i <= classnames.GetUpperBound(0); i++)
				{
					// Single quotes are doubled so each class name stays inside its SQL string
					// literal.
					classnames[i] = classnames[i].Replace("'", "''");
				}
				// Joining with "', '" and wrapping in quotes turns "a;b" into 'a', 'b' for the IN
				// list.
				classnamesString = Microsoft.VisualBasic.Strings.Join(classnames, "\', \'");
				classnamesString = "\'" + classnamesString + "\'";
				where = " ( " + where + " AND classname IN (" + classnamesString + ") ";

				// Add original where condition if defined
				if (System.Convert.ToString(Microsoft.VisualBasic.Strings.Trim(System.Convert.ToString(this.SelectNodesWhere) + "")) + "" != "")
				{
					where = where + " AND (" + this.SelectNodesWhere + ") ";
				}
				where = where + ")";

				where = " (MenuItemHideInNavigation = 0 or MenuItemHideInNavigation IS NULL) AND " + where;

				// Get result from databse using TreeProvider
				results = CommonControlFunctions.SelectMenuItems(this.TreeProvider, itemsPath, SelectNodesPathType, where, "NodeLevel, MenuItemOrder, NodeName", this.SelectNodesMaxRelativeLevel, true);
			}
			else
			{
				// Add original where condition if defined
				if (System.Convert.ToString(Microsoft.VisualBasic.Strings.Trim(System.Convert.ToString(this.SelectNodesWhere) + "")) + "" != "")
				{
					where = "( " + where + " AND (" + this.SelectNodesWhere + "))";
				}

				where = " (MenuItemHideInNavigation = 0) AND " + where;
				
				// Get result from databse using TreeProvider
				results = this.TreeProvider.SelectNodes(itemsPath, this.SelectNodesPathType, "CMS.MenuItem", where, "NodeLevel, MenuItemOrder, MenuItemCaption", this.SelectNodesMaxRelativeLevel, true);
			}

			if (this.CheckPermissionsForUserID != 0)
			{
				// Filter by user permissions
				TreeEngine.TreeSecurityProvider tree = new TreeEngine.TreeSecurityProvider(this.TreeProvider);
				// Permission filtering runs after the query, and it is applied before caching in
				// GetDataSource. The user ID is part of the default cache key for this reason.
				results = tree.FilterDataSetByPermissions(results, TreeEngine.NodePermissionsEnum.Read, this.CheckPermissionsForUserID);
			}
			return results;
		}


		/// <summary>
		/// Returns correct CSS prefix according the menu level.
		/// </summary>
		/// <param name="level">Menu item indent level</param>
		protected string GetCSSPrefix(int level)
		{
			// Without ";" the single prefix applies to every level. With ";" the prefix for each
			// level is indexed by indentLevel, and levels past the end reuse the last entry. For
			// "a;b", level 3 gets "b".
			if (Microsoft.VisualBasic.Strings.InStr(this.CSSPrefix, ";", Microsoft.VisualBasic.CompareMethod.Binary) > 0)
			{
				if (this.mCSSPrefixes == null)
				{
					// The split is cached on the first call, so a later change to CSSPrefix in the
					// same instance is not picked up.
					this.mCSSPrefixes = Microsoft.VisualBasic.Strings.Split(this.CSSPrefix, ";", -1, Microsoft.VisualBasic.CompareMethod.Binary);
				}
				if (this.mCSSPrefixes.GetUpperBound(0) >= level)
				{
					return mCSSPrefixes[level];
				}
				else
				{
					return mCSSPrefixes[this.mCSSPrefixes.GetUpperBound(0)];
				}
			}
			else
			{
				return this.CSSPrefix;
			}
		}
		#endregion


		#region "Property overrides"

		/// <summary>
		/// HTML tag that will be used for the control
		/// </summary>
		protected override HtmlTextWriterTag TagKey
		{
			get
			{
				// Setting CMSControlElement to "div", in any case and with surrounding spaces
				// ignored, renders a div wrapper. Any other value, or none, renders a span.
				if ((ConfigurationManager.AppSettings["CMSControlElement"] != null) && (ConfigurationManager.AppSettings["CMSControlElement"].ToLower().Trim() == "div"))
				{
					return HtmlTextWriterTag.Div;
				}
				else
				{
					return HtmlTextWriterTag.Span;
				}
			}
		}

		#endregion
		}
}
