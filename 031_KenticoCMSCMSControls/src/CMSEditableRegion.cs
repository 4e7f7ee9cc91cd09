/*
 * Renders one content region of a CMS page, either as an editor or as read-only output. Edit mode
 * applies when the page manager reports the page editable and the user is authorized. It shows a
 * title, an error line, and either an HTML editor or a multi-line text box. View mode writes the
 * stored value and expands %%control:name?param%% markers into user controls loaded from a
 * configured folder. Value must be assigned after the page manager is set, because its setter
 * checks the mode. IsValid measures the editor's current text against MinLength and MaxLength and
 * writes any failure into the error label.
 */
using System;
using System.ComponentModel;
using System.Configuration;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Text.RegularExpressions;
using System.Threading;
using Microsoft.VisualBasic;
using Kentico.CMS.TreeEngine;
	
namespace Kentico.CMS.CMSControls
{
	/// <summary>
	/// Chooses the editor shown in edit mode. Only HtmlEditor gets the rich editor; both other
	/// values render as a multi-line text box, with TextBox fixed to one row.
	/// </summary>
	public enum CMSEditableRegionTypeEnum
	{
		TextBox = 0,
		TextArea = 1,
		HtmlEditor = 2
	}


	/// <summary>
	/// Composite control whose child IDs sit in its own naming scope. Every setting except the
	/// injected page manager, page path and disabled flag is kept in ViewState.
	/// </summary>
	[ToolboxData("<{0}:CMSEditableRegion runat=server></{0}:CMSEditableRegion>")]
	public class CMSEditableRegion : System.Web.UI.WebControls.WebControl, System.Web.UI.INamingContainer
	{
		#region "Private variables"
		
		
		/// <summary>
		/// Cached configured path, filled on the first read of CMSDeskPath.
		/// </summary>
		private string mCMSDeskPath = null;
		
		/// <summary>
		/// Supplies the edit-mode flag; while this is null the region is always in view mode.
		/// </summary>
		private CMSPageManager mCMSPageManager = null;
		
		/// <summary>
		/// Set by ReloadControls so that Render does not rebuild the child tree a second time.
		/// </summary>
		private bool mControlsLoaded = false;
		
		private string mCurrentPageAliasPath = null;
		
		/// <summary>
		/// Last value assigned through the Value setter. View mode renders this, while the Value
		/// getter reads the child editors instead.
		/// </summary>
		private string mValue = "";			
		
		private System.Web.UI.WebControls.Label mErrorLabel = null;
		
		private bool mIsDisabled = false;

		
		private Kentico.FCKeditorV2.FCKeditor mValueFCKeditor = null;
		
		private System.Web.UI.WebControls.TextBox mValueTextBox = null; 
		
		
		
		#endregion 
		#region "Internal control properties"
		
		
		
		// Validates the content of the editable region - compares it with the min-max length
		internal bool IsValid()
		{
			// Remove all irrelevant format between tags
			string content = this.Value;
			// Drops line breaks between adjacent tags, so markup formatting does not count toward
			// the length.
			content = Regex.Replace(content, @"(>)(\r|\n)*(<)", "><");
			// Replaces each tag and the text after it with that text alone, leaving only visible
			// text: "<p>Hi</p>" becomes "Hi".
			content = Regex.Replace(content, @"(<[^>]*>)([^<]*)", "$2");
			// Each listed entity counts as one character, so "a&amp;b" becomes "a@b" with length
			// 3.
			content = Regex.Replace(content, @"(&#x?[0-9]{2,4};|&quot;|&amp;|&nbsp;|&lt;|&gt;|" +
										   @"&euro;|&copy;|&reg;|&permil;|&Dagger;|&dagger;|&lsaquo;|&rsaquo;|&bdquo;|&rdquo;|&ldquo;|&sbquo;|&rsquo;|&lsquo;|" +
										   @"&mdash;|&ndash;|&rlm;|&lrm;|&zwj;|&zwnj;|&thinsp;|&emsp;|&ensp;|&tilde;|&circ;|&Yuml;|&scaron;|&Scaron;)", "@");

			// A limit of 0 means no limit. For example, MinLength 5 with the visible text "abc"
			// (length 3) fails here.
			if ((MinLength > 0) && (content.Length < MinLength))
			{
				// The message comes from a resource string formatted with the limit as its
				// argument, and it lands in the error label.
				ErrorText = string.Format(ResMan.GetString("CMSEditableRegion.MinLengthExceed"), MinLength);
				return false;
			}

			if ((MaxLength > 0) && (content.Length > MaxLength))
			{
				ErrorText = string.Format(ResMan.GetString("CMSEditableRegion.MaxLengthExceed"), MaxLength);
				return false;
			}

			return true;
		}

		
		// Referenced CMSPageManager object
		internal CMSPageManager CMSPageManager
		{
			get
			{
				return this.mCMSPageManager;
			}
			set
			{
				this.mCMSPageManager = value;
			}
		}


		// Path to the viewed page
		internal string CurrentPageAliasPath
		{
			get
			{
				return this.mCurrentPageAliasPath;
			}
			set
			{
				this.mCurrentPageAliasPath = value;
			}
		}


		// Returns true if the control is disabled via QueryString
		internal bool IsDisabled
		{
			get
			{
				return mIsDisabled;
			}
			set
			{
				mIsDisabled = value;
			}
		}
		#endregion
		#region "Private properties"
		
		
		/// <summary>
		/// Defaults used when DialogHeight is 0: pixels for the HTML editor, rows for the text box.
		/// </summary>
		private void SetDefaultHeight()
		{
			// Setting the values to the control
			switch (this.RegionType)
			{
				case CMSEditableRegionTypeEnum.HtmlEditor:
					this.DialogHeight = 300;
					break;
				case CMSEditableRegionTypeEnum.TextArea:
					this.DialogHeight = 5;
					break;
				case CMSEditableRegionTypeEnum.TextBox:
					this.DialogHeight = 1;
					break;
			}
		}
		
		
		/// <summary>
		/// Defaults used when DialogWidth is 0: pixels for the HTML editor, columns for the text
		/// area and text box.
		/// </summary>
		private void SetDefaultWidth()
		{
			// Setting the values to the control
			switch (this.RegionType)
			{
				case CMSEditableRegionTypeEnum.HtmlEditor:
					this.DialogWidth = 600;
					break;
				case CMSEditableRegionTypeEnum.TextArea:
					this.DialogWidth = 30;
					break;
				case CMSEditableRegionTypeEnum.TextBox:
					this.DialogWidth = 30;
					break;
			}
		}
		
		
		// Returns resolved CMS Desk path
		private string CMSDeskPath
		{
			get
			{
				// Reads the app setting once. A missing or empty setting (null plus "" equals "")
				// falls back to the cmsdesk folder under the application root.
				if (this.mCMSDeskPath == null)
				{
					// Get admin path from web.config
					this.mCMSDeskPath = ConfigurationManager.AppSettings["CMSDeskVirtualPath"];
					
					if ((this.mCMSDeskPath + "") == "")
					{
						this.mCMSDeskPath = "~/cmsdesk";
					}

					// Remove last slash
					if (this.mCMSDeskPath.EndsWith("/"))
					{
						this.mCMSDeskPath.TrimEnd('/');
					}
				}

				// The cached path is resolved on every read, so an app-relative "~/" path becomes
				// a client URL.
				return this.ResolveUrl(this.mCMSDeskPath);
			}
		}
		
		
		// Control error text
		private string ErrorText
		{
			get
			{
				// Forces the label to exist, so IsValid can set ErrorText before the control has
				// built its children.
				this.EnsureChildControls();
				return this.mErrorLabel.Text;
			}
			set
			{
				this.EnsureChildControls();
				this.mErrorLabel.Text = value;
			}
		}
		#endregion
		#region "Creating controls methods and functions"
				
		
		// Create all control childs
		protected override void CreateChildControls()
		{
			// Builds both editors hidden. ReloadControls later picks which one is shown and
			// re-adds it in layout order.
			this.Controls.Clear();
			
			this.mErrorLabel = new Label();
			this.mErrorLabel.EnableViewState = false;
			this.Controls.Add(this.mErrorLabel);

			this.mValueFCKeditor = new Kentico.FCKeditorV2.FCKeditor();
			// Editor IDs derive from the region ID, so several regions on one page get distinct
			// posted field names.
			this.mValueFCKeditor.ID = "FCKEditor_" + this.ID;
			this.mValueFCKeditor.AutoDetectLanguage = false;
			// The editor language follows the current thread culture, for example "de" for German.
			this.mValueFCKeditor.DefaultLanguage = Thread.CurrentThread.CurrentCulture.TwoLetterISOLanguageName;
			this.mValueFCKeditor.Config["LinkBrowserWindowWidth"] = "600";
			this.mValueFCKeditor.Config["LinkBrowserWindowHeight"] = "500";
			this.mValueFCKeditor.Visible = false;

			// The editor-area stylesheet comes from the app setting, or main.css at the
			// application root when that setting is null or empty.
			if ((ConfigurationManager.AppSettings["CMSCSSVirtualPath"] + "") == "")
			{
				this.mValueFCKeditor.EditorAreaCSS = this.ResolveUrl("~/main.css");
			}
			else
			{
				this.mValueFCKeditor.EditorAreaCSS = ConfigurationManager.AppSettings["CMSCSSVirtualPath"];
			}

			this.Controls.Add(this.mValueFCKeditor);

			this.mValueTextBox = new TextBox();
			this.mValueTextBox.ID = "TextBox_" + this.ID;
			this.mValueTextBox.Visible = false;
			this.Controls.Add(this.mValueTextBox);
		}
		
		
		// Loads controls from value
		private void ReloadControls()
		{
			// Clears everything, including the editors created by CreateChildControls. They are
			// added back below only in edit mode, so view mode renders no editor.
			this.Controls.Clear();

			// Edit mode needs both the page manager's flag and authorization; otherwise the stored
			// value is rendered.
			if ((this.IsEditable == true) && (this.IsAuthorized == true))
			{
				// Editable mode
				System.Web.UI.WebControls.Label lblTitle = null;

				// Region title label
				lblTitle = new Label();
				lblTitle.EnableViewState = false;
				lblTitle.Text = this.RegionTitle;
				this.Controls.Add(lblTitle);

				// Add editable row
				this.Controls.Add(new LiteralControl("<table cellpadding=\"3\" cellspacing=\"0\" class=\"CMSEditableRegion\">\r\n" +
													  "<tr><td>\r\n"));
				this.Controls.Add(lblTitle);
				Controls.Add(new LiteralControl("</td></tr>" +
												"<tr><td class=\"CMSEditableRegionError\">"));
				// Error messgae
				if (this.ErrorText.Length > 0)
				{
					// The error label joins the layout only when a message has been set, for
					// example by IsValid.
					this.Controls.Add(this.mErrorLabel);
				}
				Controls.Add(new LiteralControl("</td></tr>\r\n" +
												 "<tr><td>"));


				// Set default height if not defined
				if (this.DialogHeight == 0)
				{
					// A DialogHeight or DialogWidth of 0 means unset; the chosen default is
					// written back through the property into ViewState.
					this.SetDefaultHeight();
				}

				// Set default width if not defined
				if (this.DialogWidth == 0)
				{
					this.SetDefaultWidth();
				}

				switch (this.RegionType)
				{
					case CMSEditableRegionTypeEnum.HtmlEditor:
						// Size in pixels; with the defaults the HTML editor is 600 by 300.
						this.mValueFCKeditor.Width = Unit.Pixel(this.DialogWidth);
						this.mValueFCKeditor.Height = Unit.Pixel(this.DialogHeight);
						this.mValueFCKeditor.Visible = true;
						
						if ((this.HtmlToolbarSet + "") != "")
						{
							this.mValueFCKeditor.ToolbarSet = this.HtmlToolbarSet;
						}

						// Set the HTML editor base path
						string cmsDesk = this.ResolveUrl(this.CMSDeskPath);
						if (cmsDesk.EndsWith("/") == false)
						{
							cmsDesk += "/";
						}
						// The editor's script base lives under the CMS desk folder. A trailing
						// slash is ensured first, so "/cmsdesk" yields
						// "/cmsdesk/aspnet_client/FCKEditor/".
						this.mValueFCKeditor.BasePath = cmsDesk + "aspnet_client/FCKEditor/";

						// Only the exact string "true" switches image browsing to the file
						// manager; any other value keeps the node selection dialog.
						if ((ConfigurationManager.AppSettings["CMSUseFileManagerForImages"] != null) && (ConfigurationManager.AppSettings["CMSUseFileManagerForImages"] == "true"))
						{							
							this.mValueFCKeditor.Config["ImageBrowserURL"] = cmsDesk + "FileManager/FileManagerFrameset.aspx?style=selectimage";
						}
						else
						{
							// Use standard dialog as default
							this.mValueFCKeditor.Config["ImageBrowserURL"] = cmsDesk + "Content/SelectNodeFrameset.aspx?targetID=FCKEditorLinkDialog&selectiontype=file&style=selectimage";
							this.mValueFCKeditor.Config["ImageBrowserWindowWidth"] = "1000";
						}
						this.mValueFCKeditor.Config["LinkBrowserURL"] = cmsDesk + "Content/SelectNodeFrameset.aspx?targetID=FCKEditorLinkDialog&selectiontype=link";
						this.mValueFCKeditor.Config["FlashBrowserURL"] = cmsDesk + "/Content/SelectNodeFrameset.aspx?targetID=FCKEditorLinkDialog&selectiontype=file&style=selectimage";
						if (this.IsDisabled)
						{
							// A disabled region still shows its editor, with the editor's Enabled
							// config turned off.
							this.mValueFCKeditor.Config["Enabled"] = "false";
						}
						this.Controls.Add(this.mValueFCKeditor);						
						break;
					default:
						// TEXTAREA
						if (this.RegionType == CMSEditableRegionTypeEnum.TextBox)
						{
							// TextBox differs from TextArea only by being forced to one row; both
							// use multi-line mode.
							this.DialogHeight = 1;
						}
						this.mValueTextBox.Columns = this.DialogWidth;
						this.mValueTextBox.Rows = this.DialogHeight;
						this.mValueTextBox.TextMode = TextBoxMode.MultiLine;
						// Passes MaxLength through; its default of 0 leaves the text box without a
						// length limit.
						this.mValueTextBox.MaxLength = this.MaxLength;
						this.mValueTextBox.Visible = true;
						if (IsDisabled)
						{
							this.mValueTextBox.Enabled = false;
						}
						this.Controls.Add(this.mValueTextBox);
						break;
				}

				this.mControlsLoaded = true;

				// Add end of table
				this.Controls.Add(new LiteralControl("</td></tr>\r\n" + "</table>"));
			}
			else
			{
				// View mode

				// Load the simple control
				string tempVal = this.mValue;
				// InStr is 1-based, so any position above 0 means the marker is present.
				if (Strings.InStr(tempVal, "%%control:", CompareMethod.Binary) > 0)
				{
					string[] parts = null;
					int i = 0;
					bool afterControl = false;

					// Load all parts
					parts = Strings.Split(tempVal, "%%", -1, CompareMethod.Binary);
					i = parts.GetLowerBound(0);
					while (!(i > parts.GetUpperBound(0)))
					{
						if (parts[i].StartsWith("control:"))
						{
							string name = null;
							string parameter = "";
							UserControl item = null;

							// Removes the prefix, then splits at the first question mark: "Menu?x"
							// becomes the name "Menu" and the parameter "x".
							name = Strings.Replace((parts[i] + ""), "control:", "", 1, -1, CompareMethod.Binary);
							if (Strings.InStr(name, "?", CompareMethod.Binary) > 0)
							{
								parameter = name.Substring(name.IndexOf("?") + 1);
								name = name.Substring(0, name.IndexOf("?"));
							}

							try
							{
								// Load control from path
								string ascxPath = ConfigurationManager.AppSettings["CMSASCXControlsFolder"];

								// An unset folder means the application root. A trailing slash is
								// added so the name appends cleanly.
								if ((ascxPath + "") == "")
								{
									ascxPath = "~/";
								}
								if (ascxPath.EndsWith("/") == false)
								{
									ascxPath = ascxPath + "/";
								}
								// Names that would leave the folder raise HttpParseException,
								// which the HttpException handler below turns into an inline
								// message.
								if (IsNameWithinControlsFolder(name) == false)
								{
									throw new HttpParseException("The control name is not valid.");
								}
								// The loaded path is folder plus name plus ".ascx", for example
								// "~/Menu.ascx". The ID then set from the part index, such as
								// CMSUSERCONTROL_1, stays unique within the region.
								item = (UserControl)this.Page.LoadControl(ascxPath + name + ".ascx");

								// Add control to collection
								item.ID = "CMSUSERCONTROL_" + i;
								// The parameter is applied only when it is non-empty.
								if (parameter != ("" + null))
								{
									try
									{
										// Set the control parameter if any
										((InlineUserControl)((object)item)).Parameter = parameter;
									}
									catch (Exception)
									{
										// Just skip error - user control probably cannot hold the inline parameter
									}
								}
								this.Controls.Add(item);
							}
							catch (HttpException ex)
							{
								// Any HttpException from loading, including a rejected name or a
								// missing file, is written inline instead of failing the page.
								this.Controls.Add(new LiteralControl("Error when loading control: " + ex.Message));
							}
							// Set that the last element was control
							afterControl = true;
						}
						else
						{
							// Append the %% string which was split and is not the part where control was applied
							if (afterControl == false)
							{
								// Restores the "%%" that the split removed, except before the
								// first part and right after a control, where the "%%" closed the
								// marker. For "x%%y%%control:Z%%" the output is "x", "%%y", then
								// the control.
								if (i != 0)
								{
									this.Controls.Add(new LiteralControl("%%"));
								}
							}
							this.Controls.Add(new LiteralControl(parts[i]));
							// Clear control before
							afterControl = false;
						}
						i++;
					}
				}
				else
				{
					// Load simple content 
					Literal litText = new Literal();
					// Without a marker, the stored value is written as-is, markup included.
					litText.Text = this.mValue;
					this.Controls.Add(litText);
				}

				this.mControlsLoaded = true;
			}
		}
		
		// Returns true if the control name points to a location inside the controls folder
		private static bool IsNameWithinControlsFolder(string name)
		{
			// Rejects empty names, rooted or app-relative paths, and anything containing a colon,
			// such as a drive letter.
			if ((name == null) || (name.Trim() == "") || name.StartsWith("/") || name.StartsWith("\\") || name.StartsWith("~") || (name.IndexOf(':') >= 0))
			{
				return false;
			}
			// Checks each segment split on either slash: "sub/../x" or "..\x" is refused, while
			// "sub/Menu" passes.
			foreach (string segment in name.Split('/', '\\'))
			{
				if (segment.Trim() == "..")
				{
					return false;
				}
			}
			return true;
		}
		
		protected override void OnPreRender(EventArgs e)
		{
			base.OnPreRender(e);
		}
		
		
		// Render control method
		protected override void Render(System.Web.UI.HtmlTextWriter output)
		{
			// Design mode rendering
			if (this.Context == null)
			{
				// Without an HTTP context the control is at design time, so only its title is
				// written.
				output.Write("CMSEditableRegion - " + this.RegionTitle);
			}
			else
			{
				// Builds the layout here when neither the Value setter nor an earlier render has
				// already done so.
				if (this.mControlsLoaded == false)
				{
					// Recreate the internal childs every time when value changed
					this.ReloadControls();
				}

				base.Render(output);
			}
		}
		#endregion

		#region "Control properties"
		
		
		// Type of the control - HTML element type
		protected override System.Web.UI.HtmlTextWriterTag TagKey
		{
			get
			{
				// The setting is compared case-insensitively after trimming; any other value, or
				// none, renders a span.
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
				
		
		// Returns original FALSE value for enableviewvalue
		[Category("Behavior"), DefaultValue(false), Description("Whether the control automatically saves its state for use in round-trips.")]
		public override bool EnableViewState
		{
			get
			{
				// Defaults to false, unlike the usual true, and stores that default in ViewState
				// on first read.
				if (this.ViewState["EnableViewState"] == null)
				{
					this.ViewState["EnableViewState"] = false;
				}
				return Convert.ToBoolean(this.ViewState["EnableViewState"]);
			}
			set
			{
				this.ViewState["EnableViewState"] = value;
			}
		}
		
		
		// Height of the HTML editor
		[Category("Appearence"), Description("The height of the control.")]
		public int DialogHeight
		{
			get
			{
				// Like the other ViewState-backed properties, the first read stores the default,
				// here 0, which means unset.
				if (this.ViewState["Height"] == null)
				{
					this.ViewState["Height"] = 0;
				}
				return Convert.ToInt32(this.ViewState["Height"]);
			}
			set
			{
				this.ViewState["Height"] = value;
			}
		}
		
		
		// Width of the HTML editor
		[Category("Appearence"), Description("The width of the control.")]
		public int DialogWidth
		{
			get
			{
				if (this.ViewState["Width"] == null)
				{
					this.ViewState["Width"] = 0;
				}
				return Convert.ToInt32(this.ViewState["Width"]);
			}
			set
			{
				this.ViewState["Width"] = value;
			}
		}
		
		
		// Indicates if the control has rights to modify the content
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(false)]
		public bool IsAuthorized
		{
			get
			{
				if (this.ViewState["IsAuthorized"] == null)
				{
					this.ViewState["IsAuthorized"] = true;
				}
				return Convert.ToBoolean(this.ViewState["IsAuthorized"]);
			}
			set
			{
				this.ViewState["IsAuthorized"] = value;
			}
		}

		// Indicates if the control is in editable mode
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(false)]
		public bool IsEditable
		{
			get
			{
				// Without a page manager the region never enters edit mode.
				if (this.CMSPageManager == null)
				{
					return false;
				}
				else
				{
					return this.CMSPageManager.IsEditable;
				}
			}
		}
		
		
		// Maximim length of the content
		[Category("Behavior"), Description("Maximum length of the content.")]
		public int MaxLength
		{
			get
			{
				// A value of 0 means no maximum, both in IsValid and on the text box.
				if (this.ViewState["MaxLength"] == null)
				{
					this.ViewState["MaxLength"] = 0;
				}
				return Convert.ToInt32(this.ViewState["MaxLength"]);
			}
			set
			{
				this.ViewState["MaxLength"] = value;
			}
		}
		
		
		// Min length of the content
		[Category("Behavior"), Description("Minimum length of the content.")]
		public int MinLength
		{
			get
			{
				if (this.ViewState["MinLength"] == null)
				{
					this.ViewState["MinLength"] = 0;
				}
				return Convert.ToInt32(this.ViewState["MinLength"]);
			}
			set
			{
				this.ViewState["MinLength"] = value;
			}
		}
		
		
		// Control title visible in editable mode
		[Category("Appearence"), Description("Control title which is displayed in the editable mode.")]
		public string RegionTitle
		{
			get
			{
				if (this.ViewState["RegionTitle"] == null)
				{
					// Falls back to the control ID, which is stored on first read.
					this.ViewState["RegionTitle"] = this.ID;
				}
				return Convert.ToString(this.ViewState["RegionTitle"]);
			}
			set
			{
				this.ViewState["RegionTitle"] = value;
			}
		}
		
		
		// Type of the HTML control which is displayed in the editable region
		[Category("Appearence"), Description("The type of server control which is displayed in the editable region.")]
		public CMSEditableRegionTypeEnum RegionType
		{
			get
			{
				if (this.ViewState["RegionType"] == null)
				{
					this.ViewState["RegionType"] = CMSEditableRegionTypeEnum.TextBox;
				}
				return (CMSEditableRegionTypeEnum)this.ViewState["RegionType"];
			}
			set
			{
				this.ViewState["RegionType"] = value;
			}
		}
		
		
		// Content of the region
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(false)]
		public string Value
		{
			get
			{
				// Returns what the active editor holds, which on a postback is the submitted text
				// rather than mValue.
				this.EnsureChildControls();
				// Value is for the HTML editor possible read from the control.
				if (RegionType == CMSEditableRegionTypeEnum.HtmlEditor)
				{
					return this.mValueFCKeditor.Value;
				}
				else
				{
					return this.mValueTextBox.Text;
				}
			}
			set
			{
				this.EnsureChildControls();
				// Set the local variable and only refresh control values when value assigned in code
				if ((this.Page.IsPostBack == false) && (IsEditable && IsAuthorized))
				{
					if (RegionType == CMSEditableRegionTypeEnum.HtmlEditor)
					{
						this.mValueFCKeditor.Value = value;
					}
					else
					{
						this.mValueTextBox.Text = value;
					}
				}
				
				this.mValue = value;
				
				// Recreate the internal childs every time when value changed
				if ((IsEditable == false) || (IsAuthorized == false))
				{
					this.ReloadControls();
				}				
			}
		}

		
		
		// Html Editor toolbar set name
		[Category("Appearence"), Description("HTML editor toolbar set name.")]
		public string HtmlToolbarSet
		{
			get
			{
				// When unset this yields an empty string, and ReloadControls then leaves the
				// editor's own default toolbar in place.
				return Convert.ToString(this.ViewState["HtmlToolbarSet"]);
			}
			set
			{
				this.ViewState["HtmlToolbarSet"] = value;
			}
		}
		#endregion
	}
}
