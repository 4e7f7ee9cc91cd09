/*
 * Builds a search form from child controls laid out in an HTML table: a text box, a mode list, a
 * scope list and a button. The public properties read and write the child controls directly, so
 * each one calls EnsureChildControls first so that the lists already hold their items. On the
 * first request the fields are filled from the query string. A click either goes to the DoSearch
 * handlers or redirects to the same path with the new search parameters.
 */
using System;
using System.ComponentModel;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using Kentico.CMS.TreeEngine;

namespace Kentico.CMS.CMSControls
{
	/// <summary>
	/// Search dialog: search expression, search mode (any word, all words, exact phrase), scope
	/// (all documents or the current section) and the search button. The button raises DoSearch;
	/// where nothing handles it, the page is requested again with the searchtext, searchmode and
	/// searchscope query string parameters that CMSSearchResults reads.
	/// </summary>
	[ToolboxData("<{0}:CMSSearchDialog runat=server></{0}:CMSSearchDialog>")]
	public class CMSSearchDialog : WebControl, INamingContainer
	{
		#region "Variables"

		/// <summary>
		/// The children are created with the control, so the properties never see null, but the two
		/// lists stay empty until CreateChildControls adds their items.
		/// </summary>
		protected Label mSearchForLabel = new Label();
		protected TextBox mSearchForTextBox = new TextBox();
		protected Label mSearchModeLabel = new Label();
		protected DropDownList mSearchModeList = new DropDownList();
		protected Label mSearchScopeLabel = new Label();
		protected DropDownList mSearchScopeList = new DropDownList();
		protected Button mSearchButton = new Button();

		#endregion


		#region "Events"

		/// <summary>
		/// Handler of the DoSearch event.
		/// </summary>
		public delegate void DoSearchEventHandler();

		/// <summary>
		/// Raised when the search button is clicked.
		/// </summary>
		public event DoSearchEventHandler DoSearch;

		#endregion


		#region "Properties"

		/// <summary>
		/// Searched text.
		/// </summary>
		[Category("Behavior"), DefaultValue(""), Description("Searched text.")]
		public string SearchExpression
		{
			get
			{
				EnsureChildControls();
				return mSearchForTextBox.Text;
			}
			set
			{
				EnsureChildControls();
				mSearchForTextBox.Text = value;
			}
		}


		/// <summary>
		/// Search mode.
		/// </summary>
		[Category("Behavior"), DefaultValue(SearchModeEnum.AnyWord), Description("Search mode.")]
		public SearchModeEnum SearchMode
		{
			get
			{
				EnsureChildControls();
				// The item values are the enum numbers as strings, so the selected string converts
				// back to the enum. With nothing chosen, a DropDownList selects its first item,
				// which gives AnyWord.
				return (SearchModeEnum)Convert.ToInt32(mSearchModeList.SelectedValue);
			}
			set
			{
				EnsureChildControls();
				mSearchModeList.SelectedValue = Convert.ToString((int)value);
			}
		}


		/// <summary>
		/// Search scope: 0 all documents, 1 the current section.
		/// </summary>
		[Category("Behavior"), DefaultValue(0), Description("Search scope: 0 all documents, 1 the current section.")]
		public int SearchScope
		{
			get
			{
				EnsureChildControls();
				// The scope items are "0" and "1", so only those values come back.
				return Convert.ToInt32(mSearchScopeList.SelectedValue);
			}
			set
			{
				EnsureChildControls();
				mSearchScopeList.SelectedValue = Convert.ToString(value);
			}
		}


		/// <summary>
		/// Indicates whether the search scope list is shown.
		/// </summary>
		[Category("Appearance"), DefaultValue(true), Description("Indicates whether the search scope list is shown.")]
		public bool ShowSearchScope
		{
			get
			{
				// Kept in ViewState rather than in a child control, because CreateChildControls
				// reads it once when it builds the table. Set it before the children are created,
				// or the scope row is already built or already left out.
				return ViewState["ShowSearchScope"] == null ? true : Convert.ToBoolean(ViewState["ShowSearchScope"]);
			}
			set
			{
				ViewState["ShowSearchScope"] = value;
			}
		}

		#endregion


		#region "Methods"

		/// <summary>
		/// Creates the dialog.
		/// </summary>
		protected override void CreateChildControls()
		{
			mSearchForLabel.Text = ResMan.GetString("CMSSearchDialog.SearchFor");
			mSearchForLabel.CssClass = "CMSSearchDialogSearchForLabel";
			// Fixed IDs give the posted fields stable names under this naming container, so their
			// values load back into the same controls on postback.
			mSearchForTextBox.ID = "txtSearchFor";
			mSearchForTextBox.CssClass = "CMSSearchDialogSearchForTextBox";
			mSearchModeLabel.Text = ResMan.GetString("CMSSearchDialog.SearchMode");
			mSearchModeLabel.CssClass = "CMSSearchDialogSearchModeLabel";
			mSearchModeList.ID = "drpSearchMode";
			mSearchModeList.CssClass = "CMSSearchDialogSearchModeDropDownList";
			mSearchModeList.Items.Add(new ListItem(ResMan.GetString("CMSSearchDialog.AnyWord"), Convert.ToString((int)SearchModeEnum.AnyWord)));
			mSearchModeList.Items.Add(new ListItem(ResMan.GetString("CMSSearchDialog.AllWords"), Convert.ToString((int)SearchModeEnum.AllWords)));
			mSearchModeList.Items.Add(new ListItem(ResMan.GetString("CMSSearchDialog.ExactPhrase"), Convert.ToString((int)SearchModeEnum.ExactPhrase)));
			mSearchScopeLabel.Text = ResMan.GetString("CMSSearchDialog.SearchScope");
			mSearchScopeLabel.CssClass = "CMSSearchDialogSearchScopeLabel";
			mSearchScopeList.ID = "drpSearchScope";
			mSearchScopeList.CssClass = "CMSSearchDialogSearchScopeDropDownList";
			mSearchScopeList.Items.Add(new ListItem(ResMan.GetString("CMSSearchDialog.AllDocuments"), "0"));
			mSearchScopeList.Items.Add(new ListItem(ResMan.GetString("CMSSearchDialog.CurrentSection"), "1"));
			mSearchButton.ID = "btnSearch";
			mSearchButton.Text = ResMan.GetString("CMSSearchDialog.Go");
			mSearchButton.CssClass = "CMSSearchDialogSearchButton";
			// Wired each time the children are built, so the click event can be raised on the
			// postback.
			mSearchButton.Click += new EventHandler(SearchButton_Click);

			// The values of the last search stay in the dialog.
			if ((Context != null) && !Page.IsPostBack)
			{
				// Appending "" turns a missing parameter into an empty string instead of null.
				mSearchForTextBox.Text = Page.Request.QueryString["searchtext"] + "";
				if (Page.Request.QueryString["searchmode"] + "" != "")
				{
					mSearchModeList.SelectedValue = Page.Request.QueryString["searchmode"];
				}
				if (Page.Request.QueryString["searchscope"] + "" != "")
				{
					mSearchScopeList.SelectedValue = Page.Request.QueryString["searchscope"];
				}
			}

			Controls.Add(new LiteralControl("<table class=\"CMSSearchDialogTable\"><tr><td>"));
			Controls.Add(mSearchForLabel);
			Controls.Add(new LiteralControl("</td><td>"));
			Controls.Add(mSearchForTextBox);
			Controls.Add(new LiteralControl("</td></tr><tr><td>"));
			Controls.Add(mSearchModeLabel);
			Controls.Add(new LiteralControl("</td><td>"));
			Controls.Add(mSearchModeList);
			Controls.Add(new LiteralControl("</td></tr>"));
			// With the row left out, the scope list is never rendered, and SearchScope still
			// reports its first item, 0, unless the query string set it.
			if (ShowSearchScope)
			{
				Controls.Add(new LiteralControl("<tr><td>"));
				Controls.Add(mSearchScopeLabel);
				Controls.Add(new LiteralControl("</td><td>"));
				Controls.Add(mSearchScopeList);
				Controls.Add(new LiteralControl("</td></tr>"));
			}
			Controls.Add(new LiteralControl("<tr><td>&nbsp;</td><td>"));
			Controls.Add(mSearchButton);
			Controls.Add(new LiteralControl("</td></tr></table>"));
		}


		/// <summary>
		/// Raises DoSearch, or passes the search to the page by the query string.
		/// </summary>
		private void SearchButton_Click(object sender, EventArgs e)
		{
			// Any attached handler replaces the redirect completely.
			if (DoSearch != null)
			{
				DoSearch();
			}
			else
			{
				// Example: the text "a b" with scope 1 on /search.aspx?aliaspath=/news gives
				// /search.aspx?searchtext=a+b&searchmode=(mode
				// number)&searchscope=1&aliaspath=%2fnews.
				string url = Page.Request.Path + "?searchtext=" + HttpUtility.UrlEncode(SearchExpression) + "&searchmode=" + (int)SearchMode + "&searchscope=" + SearchScope;
				foreach (string key in Page.Request.QueryString.AllKeys)
				{
					// Skipping the three search keys keeps them from appearing twice. A null key
					// comes from a query part written without "=", and such parts are dropped.
					if ((key != null) && (key != "searchtext") && (key != "searchmode") && (key != "searchscope"))
					{
						url += "&" + HttpUtility.UrlEncode(key) + "=" + HttpUtility.UrlEncode(Page.Request.QueryString[key]);
					}
				}
				// Response.Redirect(url) ends the response, so no later page code runs for this
				// request.
				Page.Response.Redirect(url);
			}
		}

		#endregion
	}
}
