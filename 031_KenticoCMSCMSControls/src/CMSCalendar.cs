using System;
using System.Data;
using System.Configuration;
using System.Web.UI;
using System.ComponentModel;
using Microsoft.VisualBasic;

using Kentico.CMS.CMSControls;
using Kentico.CMS.TreeEngine;

using TreeNode = Kentico.CMS.TreeEngine.TreeNode;

namespace Kentico.CMS.CMSControls
{
	/// <summary>
	/// CMS Calendar control wrapper.
	/// </summary>
	[ToolboxData("<{0}:CMSCalendar runat=server></{0}:CMSCalendar>")]
	[Serializable]
	public class CMSCalendar : BasicCalendar
	{
		#region "Variables"

		/// <summary>
		/// This is created lazily by the TreeProvider getter.
		/// </summary>
		private TreeProvider mTreeProvider;

		#endregion


		#region "Relationship properties"

		/// <summary>
		/// If true, return nodes that has relationship limited to display left side of this relationship.
		/// </summary>
		[DefaultValue(true), Category("Behavior"), Description("If true, the returned nodes are on the right side of the relationship.")]
		public bool RelatedNodeIsOnTheLeftSide
		{
			get
			{
				if (ViewState["RelatedNodeIsOnTheLeftSide"] == null)
				{
					// The default is stored on first read, so later reads come from ViewState.
					ViewState["RelatedNodeIsOnTheLeftSide"] = true;
				}
				return Convert.ToBoolean(ViewState["RelatedNodeIsOnTheLeftSide"]);
			}
			set
			{
				ViewState["RelatedNodeIsOnTheLeftSide"] = value;
			}
		}


		/// <summary>
		/// Relationship name
		/// </summary>
		[DefaultValue(""), Category("Behavior"), Description("Name of the relationship.")]
		public string RelationshipName
		{
			get
			{
				if (ViewState["RelationshipName"] == null)
				{
					ViewState["RelationshipName"] = "";
				}
				return Convert.ToString(ViewState["RelationshipName"]);
			}
			set
			{
				ViewState["RelationshipName"] = value;
			}
		}


		/// <summary>
		/// Id of the node which is in relationship with.
		/// </summary>
		[Category("Behavior"), DefaultValue(0), Description("Select nodes with given relationship with given node.")]
		public int RelationshipWithNodeId
		{
			get
			{
				if (ViewState["RelationshipWithNodeId"] == null)
				{
					ViewState["RelationshipWithNodeId"] = 0;
				}
				return Convert.ToInt32(ViewState["RelationshipWithNodeId"]);
			}
			set
			{
				ViewState["RelationshipWithNodeId"] = value;
			}
		}

		#endregion


		#region "Permissions properties"

		/// <summary>
		/// If different from 0 (default value), only nodes that defined user have permissions for, are selected. 
		/// UserID of the current user may be set. If value of this property is 0, no permission are checked.
		/// </summary>
		[DefaultValue(0), Category("Behavior"), Description("Allows you to specify the UserID of the current user. " +
																"If the value is 0 (default value) no permissions are checked. " +
																"Otherwise, only nodes for which the user has read permission are displayed.")]
		public int CheckPermissionsForUserID
		{
			get
			{
				if (ViewState["CheckPermissionsForUserID"] == null)
				{
					ViewState["CheckPermissionsForUserID"] = 0;
				}
				return Convert.ToInt32(ViewState["CheckPermissionsForUserID"]);
			}
			set
			{
				ViewState["CheckPermissionsForUserID"] = value;
			}
		}

		#endregion


		#region "Multilang properties"

		/// <summary>
		/// Code of preferred culture.
		/// </summary>
		[Description("Code of the preferred culture (en-us, fr-fr, etc.). If it's not specified, it is read from the CMSPreferredCulture session variable and then from the CMSDefaultCultureCode configuration key."), Category("Behavior"), DefaultValue("")]
		public string PreferredCultureCode
		{
			get
			{
				if ((this.Context != null))
				{
					// With a context the culture is resolved by CommonControlFunctions; without
					// one, the raw ViewState value is returned and may be empty.
					return CommonControlFunctions.GetPreferredCultureCode(this.ViewState);
				}
				else
				{
					return Convert.ToString(this.ViewState["PreferredCultureCode"]);
				}
			}
			set
			{
				this.ViewState["PreferredCultureCode"] = value;
			}
		}


		/// <summary>
		/// Returns false by default,
		/// true if the result data and cultureCode parameters
		/// should be combined with data in default language.
		/// </summary>
		[Description("Indicates if the results should be combined with default language versions in case the translated version is not available."), Category("Behavior"), DefaultValue(false)]
		public bool CombineWithDefaultCulture
		{
			get
			{
				if (this.ViewState["CombineWithDefaultCulture"] == null)
				{
					// The app setting matches "true" case-insensitively after trimming; a missing
					// key gives false. The result is stored in ViewState, so the configuration is
					// read only on first access.
					if ((ConfigurationManager.AppSettings["CMSCombineWithDefaultCulture"] + "").Trim().ToLower() == "true")
					{
						this.ViewState["CombineWithDefaultCulture"] = true;
					}
					else
					{
						this.ViewState["CombineWithDefaultCulture"] = false;
					}
				}
				return Convert.ToBoolean(this.ViewState["CombineWithDefaultCulture"]);
			}
			set
			{
				this.ViewState["CombineWithDefaultCulture"] = value;
			}
		}

		#endregion


		#region "Constructors"

		/// <summary>
		/// Default constructor.
		/// </summary>
		public CMSCalendar()
		{

		}


		/// <summary>
		/// Constructor with parameters.
		/// </summary>
		/// <param name="treeProvider">TreeProvider</param>
		public CMSCalendar(TreeProvider treeProvider)
		{
			if ((this.Context != null))
			{
				TreeProvider = treeProvider;
			}
		}

		#endregion


		#region "Select nodes properties"


		/// <summary>
		/// Path of the nodes to be displayed.
		/// </summary>
		[Description("Path of the nodes to be selected. It may contain wild-card characters, such as '%' or '_'."), Category("Behavior"), DefaultValue("")]
		public string SelectNodesPath
		{
			get
			{
				// A blank or whitespace-only value counts as unset.
				if (ViewState["SelectNodesPath"] == null || Strings.Trim(Convert.ToString(ViewState["SelectNodesPath"]) + "") == "")
				{
					if ((this.Context != null))
					{
						// With no path set, the default is the aliaspath query parameter plus
						// "/%", so pages below the requested page are selected. A missing
						// parameter yields "/%". The value is kept in ViewState, so later reads
						// reuse it.
						ViewState["SelectNodesPath"] = this.Page.Request.QueryString["aliaspath"] + "/%";
					}
				}
				return CommonControlFunctions.AddBaseAliasPath(Convert.ToString(ViewState["SelectNodesPath"]));
			}
			set
			{
				ViewState["SelectNodesPath"] = value;
			}
		}


		/// <summary>
		/// Type of path being passed.
		/// </summary>
		[Description("Type of the provided path."), Category("Behavior"), DefaultValue(TreePathTypeEnum.Page)]
		public TreePathTypeEnum SelectNodesPathType
		{
			get
			{
				if (ViewState["SelectNodesPathType"] == null)
				{
					ViewState["SelectNodesPathType"] = TreePathTypeEnum.Page;
				}
				return (TreePathTypeEnum)ViewState["SelectNodesPathType"];
			}
			set
			{
				ViewState["SelectNodesPathType"] = value;
			}
		}


		/// <summary>
		/// Class name of the nodes to be displayed. Use CMS.MenuItem for menu items. Leave blank to retrieve all nodes.
		/// </summary>
		[Description("Name of the content class to be selected in format application.class."), Category("Behavior"), DefaultValue("")]
		public string SelectNodesClassName
		{
			get
			{
				return Convert.ToString(ViewState["SelectNodesClassName"]);
			}
			set
			{
				ViewState["SelectNodesClassName"] = value;
			}
		}


		/// <summary>
		/// WHERE condition to be used to filter the nodes.
		/// </summary>
		[Description("Where condition."), Category("Behavior"), DefaultValue("")]
		public string SelectNodesWhere
		{
			get
			{
				// The value is trimmed, and null becomes an empty string.
				return Strings.Trim(Convert.ToString(ViewState["SelectNodesWhere"]) + "");
			}
			set
			{
				ViewState["SelectNodesWhere"] = value;
			}
		}


		/// <summary>
		/// ORDER BY expression (without ORDER BY keyword).
		/// </summary>
		[Description("ORDER BY expression."), Category("Behavior"), DefaultValue("")]
		public string SelectNodesOrderBy
		{
			get
			{
				return Convert.ToString(ViewState["SelectNodesOrderBy"]);
			}
			set
			{
				ViewState["SelectNodesOrderBy"] = value;
			}
		}


		/// <summary>
		/// MaxRelativeLevel parameter of the SelectNodes method (see TreeProvider).
		/// </summary>
		[Description("Maximum relative node level to be returned. Value 1 returns only the node itself. Use -1 for unlimited recurrence."), Category("Behavior"), DefaultValue((-1))]
		public int SelectNodesMaxRelativeLevel
		{
			get
			{
				// A missing or empty value maps to -1, meaning unlimited depth.
				if (Convert.ToString(ViewState["SelectNodesMaxRelativeLevel"]) + "" == "")
				{
					ViewState["SelectNodesMaxRelativeLevel"] = -1;
				}
				return Convert.ToInt32(ViewState["SelectNodesMaxRelativeLevel"]);
			}
			set
			{
				ViewState["SelectNodesMaxRelativeLevel"] = value;
			}
		}

		#endregion


		#region "Cache properties"

		/// <summary>
		/// Control's number of minutes they are cached.
		/// </summary>
		[Description("Number of minutes the retrieved content is cached for. Zero indicates that the content will not be cached."), Category("Behavior"), DefaultValue(0)]
		public int CacheMinutes
		{
			get
			{
				if (ViewState["CacheMinutes"] == null)
				{
					if (Convert.ToString(ConfigurationManager.AppSettings["CMSCacheMinutes"]) + "" != "")
					{
						// The raw setting string is stored and parsed on every get, so a
						// non-numeric value makes Convert.ToInt32 throw.
						ViewState["CacheMinutes"] = ConfigurationManager.AppSettings["CMSCacheMinutes"];
					}
					else
					{
						ViewState["CacheMinutes"] = 0;
					}
				}
				return Convert.ToInt32(ViewState["CacheMinutes"]);
			}
			set
			{
				ViewState["CacheMinutes"] = value;
			}
		}


		/// <summary>
		/// Control's cache item name.
		/// </summary>
		[DefaultValue(""), Category("Behavior"), Description("Name of the cache item the control will use.")]
		public string CacheItemName
		{
			get
			{
				return Convert.ToString(ViewState["CacheItemName"]);
			}
			set
			{
				ViewState["CacheItemName"] = value;
			}
		}

		#endregion


		#region "Data Properties"

		/// <summary>
		/// Tree provider instance
		/// </summary>
		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public TreeProvider TreeProvider
		{
			get
			{
				if (mTreeProvider == null)
				{
					mTreeProvider = new TreeProvider();
					// The culture setting is copied only when the provider is created here. Later
					// changes to CombineWithDefaultCulture do not reach an existing provider, and
					// a provider assigned through the setter keeps its own setting.
					mTreeProvider.CombineWithDefaultCulture = CombineWithDefaultCulture;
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
		/// On pre render. Load data.
		/// </summary>
		protected override void OnPreRender(EventArgs e)
		{
			// Load data
			LoadData();

			// Data is loaded before the base pre-render, so it is bound before the base control
			// prepares its output.
			base.OnPreRender(e);
		}


		/// <summary>
		/// Loads data and binds it if no data source is set.
		/// </summary>
		private void LoadData()
		{
			string cacheItemName = null;
			string path = null;

			// The custom condition is ANDed with the published filter and wrapped in its own
			// parentheses. This keeps an OR inside it from widening the result beyond published
			// items. For example, "A OR B" becomes "( ( Published = 1 ) AND ( A OR B ) )".
			string clientPublished = " ( Published = 1 ) ";

			// Prepare where condition
			string where = Strings.Trim(Convert.ToString(this.SelectNodesWhere) + "") != "" ?
				( "( " + clientPublished + " AND ( " + Convert.ToString(this.SelectNodesWhere) + " ) ) ") 
				: clientPublished;

			// Select path
			path = this.SelectNodesPath;

			// Make current path culture relative
			if ((this.SelectNodesPathType == TreePathTypeEnum.Page) && CommonControlFunctions.UseMultilingualSupport())
			{
				// The culture code is prefixed only for page paths when multilingual support is
				// on. With culture en-us and path /news/% the query path becomes /en-us/news/%.
				path = "/" + this.PreferredCultureCode + path;
			}

			// If data source is null
			if ((this.DataSource == null))
			{
				// Exit if no datasource is defined
				if (Convert.ToString(SelectNodesPath) + "" == "")
				{
					// Without a path nothing is loaded or bound. An externally assigned DataSource
					// skips this whole block.
					return;
				}

				// If our cache is setup to zero, just load the data from database.
				if ((this.CacheMinutes == 0))
				{
					// With CacheMinutes at zero, every request queries the database.
					DataSource = GetDataSet(path, where, SelectNodesOrderBy).Tables[0];
				}
				// If there is cached minutes setup and no data are loaded, load the data from the database.
				else
				{
					if (Convert.ToString(this.CacheItemName) + "" == "")
					{
						// The default cache key joins the request URL, the preferred culture and
						// ClientID. The same control on another page, query string or language
						// gets its own entry, and two calendars on one page do not share data.
						cacheItemName = this.Context.Request.Url.ToString() + "|" + CommonControlFunctions.GetPreferredCulture() + "|" + this.ClientID;
					}
					else
					{
						cacheItemName = this.CacheItemName;
					}

					// If our cached item is empty, load the data for the first time.
					if ((this.Context.Cache[cacheItemName] == null))
					{
						DataSource = GetDataSet(path, where, SelectNodesOrderBy).Tables[0];
						// If data are loaded, save them to the cache only if there is no data load error
						if ((DataSource != null))
						{
							// The entry uses absolute expiration. With CacheMinutes = 5 it is
							// dropped five minutes after insertion, and reads never extend it.
							this.Context.Cache.Insert(cacheItemName, DataSource, null, DateAndTime.Now.AddMinutes(CacheMinutes), System.Web.Caching.Cache.NoSlidingExpiration);
						}
					}
					//  If our cache contains some data, just used them.
					else
					{
						// The table stored under this key is reused until it expires.
						DataSource = this.Context.Cache[cacheItemName];
					}
				}

				// Binding happens here only when this control supplied the data itself.
				base.DataBind();
			}
		}

		#endregion


		#region "Data access methods"


		/// <summary>
		/// Retrieves data from the database.
		/// </summary>
		/// <param name="path">Path for the SelectNodes method.</param>
		/// <param name="where">Where condition for the SelectNodes method.</param>
		/// <param name="orderByExpression">Order by condition for the SelectNodes method.</param>
		protected virtual DataSet GetDataSet(string path, string where, string orderByExpression)
		{

			DataSet resultDataSet = null;
			// Relationship selection applies only when both a non-zero node id and a non-empty
			// relationship name are given. Otherwise only the path filters.
			if ((RelationshipWithNodeId != 0) && Convert.ToString(RelationshipName) + "" != "")
			{ // Select nodes with relationship to other node
				resultDataSet = TreeProvider.SelectNodes(path, this.SelectNodesPathType, this.SelectNodesClassName, where, orderByExpression, this.SelectNodesMaxRelativeLevel, true, RelationshipWithNodeId, RelationshipName, RelatedNodeIsOnTheLeftSide);
			}
			else
			{ // Select nodes only by path
				resultDataSet = TreeProvider.SelectNodes(path, this.SelectNodesPathType, this.SelectNodesClassName, where, orderByExpression, this.SelectNodesMaxRelativeLevel);
			}

			// Check permissions
			if (CheckPermissionsForUserID != 0)
			{
				TreeSecurityProvider trSecurity = new TreeSecurityProvider(TreeProvider);
				resultDataSet = trSecurity.FilterDataSetByPermissions(resultDataSet, NodePermissionsEnum.Read, CheckPermissionsForUserID);
			}

			return resultDataSet;

		}


		#endregion


		#region "Rendering"

		/// <summary>
		/// Render HTML tag.
		/// </summary>
		protected override HtmlTextWriterTag TagKey
		{
			get
			{
				// A CMSControlElement setting of "div", in any case, wraps the control in a div.
				// Any other or missing value renders a span.
				if (((ConfigurationManager.AppSettings["CMSControlElement"] != null) && ConfigurationManager.AppSettings["CMSControlElement"].ToLower().Trim() == "div"))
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
