/*
 * Shows the posts of one forum as a threaded, pageable grid, and swaps the grid for a post form
 * when a user adds, replies to or edits a post. On each visible load the query string chooses the
 * forum: by ID, by code name, by tree path, or by creating a new forum in a group. That choice
 * decides whether anything is shown at all. The post list is read once, reordered so replies
 * follow their parents, and kept in ViewState across postbacks, while grid commands turn the form
 * on through a ViewState flag. Deleting a post or creating a forum ends in a redirect that carries
 * an info or error message in the query string, and the next request shows it in the labels.
 */
using System;
using System.Data;
using System.Configuration;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Text;
using System.Web.Caching;

using Microsoft.VisualBasic;
using Kentico.CMS.TreeEngine;
using Kentico.CMS.DataEngine;
using Kentico.CMS.Forums;


namespace Kentico.CMS.CMSDesk
{
public partial class ForumPosts : System.Web.UI.UserControl, IForumPosts
{
	protected System.Web.UI.WebControls.Label lblInfo;
	protected System.Web.UI.WebControls.Label lblError;
	protected System.Web.UI.WebControls.LinkButton btnForumPostAdd;
	protected System.Web.UI.WebControls.PlaceHolder panAddPost;
	protected System.Web.UI.WebControls.Label lblForumDisplayName;
	protected System.Web.UI.WebControls.Label lblForumDescription;
	protected System.Web.UI.WebControls.DataGrid CMSForumPostsRepeater;
	protected ForumPostForm CMSForumPostForm;
	protected System.Web.UI.WebControls.Panel panForumPostForm;
	protected System.Web.UI.WebControls.Literal ltlScript;
	protected System.Web.UI.WebControls.Label lblForumClosedInfo;
	protected System.Web.UI.WebControls.Label lblBreadCrumb;
	protected System.Web.UI.WebControls.PlaceHolder plcBreadCrumbs;

	/// <summary>
	/// Backing field for CurrentForum. SetFormValues may also replace it with a loaded forum, or
	/// set it to null when lookup fails.
	/// </summary>
	private Forum mForum;
	/// <summary>
	/// Request-level cache of the reordered post table; the ViewState copy is what carries it
	/// across postbacks.
	/// </summary>
	private System.Data.DataTable mForumPostDataTable;
	private string mForumGroupCodeName;
	/// <summary>
	/// Filled by reference in ProcessRequestQuery and then read by SetFormValues to pick how the
	/// forum is located.
	/// </summary>
	private ForumFunctions.SelectionTypeEnum mSelectionType;
	/// <summary>
	/// These three flags start false on every request. LoadPermisions or the command handlers set
	/// them, and panAddPost visibility depends on the create flag.
	/// </summary>
	private bool mCanCreateForumPost;
	private bool mCanModifyForumPost;
	private bool mCanDeleteForumPost;

	private readonly string mPageResourcesPrefix = "ForumPosts.";
	/// <summary>
	/// Set to false when no forum could be resolved. SetFormInitialState then hides every part of
	/// the form.
	/// </summary>
	private bool mShowForm = true;
	private bool mHideBreadCrumbs = false;

	/// <summary>
	/// These hold resource keys until LoadResources overwrites each one with its localized text.
	/// Markup that reads them before that sees the raw key.
	/// </summary>
	protected string titleForumPostAdd = "ForumPosts.TitleForumPostAdd";
	protected string titleForumPostReply = "ForumPosts.TitleForumPostReply";
	protected string titleForumPostEdit = "ForumPosts.TitleForumPostEdit";
	protected string titleForumPostDelete = "ForumPosts.TitleForumPostDelete";
	protected string titleForumPostAuthor = "ForumPosts.TitleForumPostAuthor";
	protected string titleForumPostTime = "ForumPosts.TitleForumPostTime";
	protected string titleForumPostSubject = "ForumPosts.TitleForumPostSubject";
	protected string titleForumPost = "ForumPosts.TitleForumPost";
	protected string confirmForumPostDelete = "ForumPost.ConfirmDelete";
    /// <summary>
    /// Makes loadForm run its body at most once per request, even though the first load, command
    /// handlers and PreRender all call it.
    /// </summary>
    private bool dataLoaded = false;


    #region "Page events"

    private void Page_Init(System.Object sender, System.EventArgs e)
    {

        InitializeComponent();

    }


    #endregion


    #region "Properties"

    /// <summary>
    /// Returns object of current forum.
    /// </summary>
    protected Forum CurrentForum
    {
        get
        {
            // Creates an empty forum on a fresh connection on first access. The ForumID and code
            // name setters and SelectData then fill it in.
            if (mForum == null)
            {
                mForum = new Forum(new GeneralConnection(Functions.GetConnectionString()));               
            }
            return mForum;
        }
    }


    /// <summary>
    /// Returns forum post data table.
    /// </summary>
    protected System.Data.DataTable ForumPostDataTable
    {
        get
        {
            if (mForumPostDataTable == null)
            {
                // The table is built only when ViewState has no copy. Later postbacks reuse the
                // saved rows, so a fresh GET, such as the redirect from ReloadPage, is what shows
                // new posts.
                if (ViewState["StateForumPostDataTable"] == null)
                {
                    //' Get forum post list
                    // Stores table to viewstate
                    // Add column HasChildPosts
                    // Set child-posts directly under parent post
                    // HasChildPosts property is used for image of expanded/collapsed post

                    System.Data.DataTable dt = CurrentForum.GetPosts().Tables[0];
                    // Added column feeds the expanded or collapsed image for each post.
                    dt.Columns.Add("HasChildPosts", typeof(System.Boolean));

                    System.Int32 i = 0;
                    // The row count is re-read on every pass because rows are moved inside the
                    // loop.
                    while (i < dt.Rows.Count)
                    {
                        DataRow row = dt.Rows[i];

                        // Get child posts
                        int postId = System.Convert.ToInt32(row["PostID"]);
                        // Children of the current row, in PostTime order.
                        DataRow[] rows = dt.Select("ParentPostID=" + postId, "PostTime");
                        if (rows != null)
                        {
                            // True when at least one row names this post as its parent.
                            row["HasChildPosts"] = ! (rows.Length == 0);

                            // Put child posts directly under parent

                            System.Int32 j = i + 1;
                            // Each child is placed at position j right after its parent, and j
                            // then moves on. For example, rows A, C, B, where B replies to A and C
                            // replies to B, become A, B, C when i is 0. Then, at i equal to 1, C
                            // is already under B, so the thread ends up depth-first.
                            foreach (DataRow childRow in rows)
                            {
                                if (childRow["PostID"] != dt.Rows[j]["PostID"])
                                {
                                    DataRow newRow = dt.NewRow();
                                    // The child is copied into a new row and the original removed,
                                    // because a DataRow already in the table cannot be inserted
                                    // again at another index.
                                    newRow.ItemArray = childRow.ItemArray;

                                    dt.Rows.InsertAt(newRow, j);                                   
                                    dt.Rows.Remove(childRow);
                                }

                                j += 1;
                            }
                        }
                        else
                        {
                            row["HasChildPosts"] = false;
                        }

                        i++;
                    }

                    mForumPostDataTable = dt;
                    // Stored so postbacks can rebuild the grid and look posts up by PostID without
                    // querying again.
                    ViewState["StateForumPostDataTable"] = mForumPostDataTable;
                }
                else
                {
                    mForumPostDataTable = (System.Data.DataTable)ViewState["StateForumPostDataTable"];
                }
            }

            return mForumPostDataTable;
        }
    }


    /// <summary>
    /// Gets or Sets state ID
    /// </summary>
    protected System.Int32 StateID
    {
        get
        {
            // Returns 0 when nothing has been stored, which happens before SetFormValues has
            // resolved a forum.
            if (ViewState["StateID"] == null)
            {
                return 0;
            }
            return (System.Int32)ViewState["StateID"];
        }
        set
        {
            ViewState["StateID"] = value;
        }
    }


    /// <summary>
    /// Gets or Sets state IDPath
    /// </summary>
    protected System.String StateIDPath
    {
        get
        {
            if ((ViewState["StateIDPath"] == null))
            {
                return "";
            }
            else
            {
                return (System.String)ViewState["StateIDPath"];
            }
        }
        set
        {
            ViewState["StateIDPath"] = value;
        }
    }


    /// <summary>
    /// Gets  if user CAN create forum post.
    /// </summary>
    protected bool CanCreateForumPost
    {
        get
        {
            return mCanCreateForumPost;
        }
    }


    /// <summary>
    /// Gets  if user CAN modify forum post.
    /// </summary>
    protected bool CanModifyForumPost
    {
        get
        {
            return mCanModifyForumPost;
        }
    }


    /// <summary>
    /// Gets  if user CAN delete forum post.
    /// </summary>
    protected bool CanDeleteForumPost
    {
        get
        {
            return mCanDeleteForumPost;
        }
    }


    /// <summary>
    /// Gets or sets a value indicating whether to hide breadcrumbs.
    /// </summary>
    public bool HideBreadCrumbs
    {
        get
        {
            return this.mHideBreadCrumbs;
        }
        set
        {
            this.mHideBreadCrumbs = value;
        }
    }

    /// <summary>
    /// Gets or sets a value indicating whether to hide breadcrumbs.
    /// </summary>
    bool IForumPosts.HideBreadCrumbs
    {
        get
        {
            return this.HideBreadCrumbs;
        }
        set
        {
            this.HideBreadCrumbs = value;
        }
    }


    /// <summary>
    /// Gets or sets the ForumID property.
    /// Setting this property also sat value of ForumID property in CMSForum form. 
    /// Do not use ForumID property of CMSForum form.  
    /// </summary>
    public int ForumID
    {
        get
        {
            return CurrentForum.ForumID;
        }
        set
        {
            // Keeps the embedded post form on the same forum as this control, so both must be set
            // through this property.
            CurrentForum.ForumID = value;
            CMSForumPostForm.ForumID = value;
        }
    }

    /// <summary>
    /// Gets or sets the ForumID property.
    /// Setting this property also sat value of ForumID property in CMSForum form. 
    /// Do not use ForumID property of CMSForum form.  
    /// </summary>
    int IForumPosts.ForumID
    {
        get
        {
            return this.ForumID;
        }
        set
        {
            this.ForumID = value;
        }
    }


    /// <summary>
    /// Gets or sets the ForumCodeName property.
    /// </summary>
    public string ForumCodeName
    {
        get
        {
            return CurrentForum.ForumCodeName;
        }
        set
        {
            CurrentForum.ForumCodeName = value;
        }
    }

    /// <summary>
    /// Gets or sets the ForumCodeName property.
    /// </summary>
    string IForumPosts.ForumCodeName
    {
        get
        {
            return this.ForumCodeName;
        }
        set
        {
            this.ForumCodeName = value;
        }
    }


    /// <summary>
    /// Gets or sets the ForumGroupID property
    /// </summary>
    public int ForumGroupID
    {
        get
        {
            return CurrentForum.ForumGroupID;
        }
        set
        {
            CurrentForum.ForumGroupID = value;
        }
    }

    /// <summary>
    /// Gets or sets the ForumGroupID property
    /// </summary>
    int IForumPosts.ForumGroupID
    {
        get
        {
            return this.ForumGroupID;
        }
        set
        {
            this.ForumGroupID = value;
        }
    }


    /// <summary>
    /// Gets the ForumGroupCodeName property
    /// </summary>
    public string ForumGroupCodeName
    {
        get
        {
            // Appending an empty string turns null into an empty string. The group code name is
            // therefore looked up by the current ForumGroupID whenever it is null or empty, and
            // cached afterwards.
            if ((mForumGroupCodeName == null) || (mForumGroupCodeName + "" == ""))
            {
                mForumGroupCodeName = ForumFunctions.GetCodeNameByID("CMSForums.ForumGroup", CurrentForum.ForumGroupID, CurrentForum.Connection);
            }
            return mForumGroupCodeName;
        }
    }

    /// <summary>
    /// Gets the ForumGroupCodeName property
    /// </summary>
    string IForumPosts.ForumGroupCodeName
    {
        get
        {
            return this.ForumGroupCodeName;
        }
    }


    /// <summary>
    /// Gets or sets the displayForumPostForm of forumPosts.
    /// True - displays ForumPostForm
    /// False - forum posts are shown
    /// </summary>
    private bool displayForumPostForm
    {
        get
        {
            // Defaults to false (grid shown) and is written back, so the flag lasts across
            // postbacks until a command changes it.
            if (ViewState["displayForumPostForm"] == null)
            {
                ViewState["displayForumPostForm"] = false;
            }
            return (bool)ViewState["displayForumPostForm"];

        }
        set
        {
            ViewState["displayForumPostForm"] = value;
        }
    }

    #endregion


    #region "Page events"

    private void Page_Load(System.Object sender, System.EventArgs e)
    {
        // A hidden control does no query processing and no binding.
        if (Visible)
        {
            // Runs on every visible request, including postbacks, so mForum and the labels are
            // resolved before any command handler uses CurrentForum.
            SetFormValues(ProcessRequestQuery());

            // On postbacks, loadForm is left to the command handler or to OnPreRender, so state
            // changed by a command is applied before binding.
            if (!IsPostBack)
            {
                loadForm();
            }
        }
    }

    /// <summary>
    /// Load form.
    /// </summary>
    private void loadForm()
    {
        // The first caller in a request wins, and every later call does nothing.
        if (!(dataLoaded))
        {
            dataLoaded = true;

            // Runs before DataBind so that LoadResources has already turned the title fields into
            // localized text when the grid items read them.
            SetFormInitialState();

            // Binds the reordered, ViewState-backed table rather than querying posts again.
            CMSForumPostsRepeater.DataSource = ForumPostDataTable;
            CMSForumPostsRepeater.DataBind();

            btnForumPostAdd.Text = ResMan.GetString("ForumPosts.TitleForumPostAdd");
            plcBreadCrumbs.Visible = !HideBreadCrumbs;
        }
    }


    protected override void OnPreRender(System.EventArgs e)
    {
        // Covers postbacks with no grid command, which would otherwise skip visibility setup and
        // binding.
        loadForm();
    }

    #endregion


    #region "HandleEvents"

    /// <summary>
    /// Event handlers for all ForumPost actions
    /// </summary>
    protected void ProcessForumPostRequest(object sender, CommandEventArgs e)
    {
        string parameter = (string)e.CommandArgument;
        ForumPostForm currentForm = (ForumPostForm)FindControl("CMSForumPostForm");

        // Command names are compared in lower case, and unknown names only refresh the breadcrumb
        // and labels below.
        switch (e.CommandName.ToLower())
        {
            case "addnewpost":
                // Posting is allowed only while the forum is open, and a ParentPostID of 0 makes
                // the new post top-level.
                mCanCreateForumPost = CurrentForum.ForumOpen;
                CMSForumPostForm.ParentPostID= 0;
                displayForumPostForm = true;
                break;

            case "replytopost":
                mCanCreateForumPost = CurrentForum.ForumOpen;
                // Only a numeric argument leads to a lookup, and the post with that PostID is
                // expected to be in the cached table.
                if (Information.IsNumeric(parameter))
                {
                    currentForm.ParentForumPost = new ForumPost(this.ForumPostDataTable.Select("PostID=" + parameter)[0]);
                    CMSForumPostForm.ParentPostID = int.Parse(parameter);
                    displayForumPostForm = true;
                }
                break;

            case "editpost":
                // Returns the modify permission; its name suggests it may also redirect.
                mCanModifyForumPost = ForumWebFunctions.CanModifyRedirect();

                if (Information.IsNumeric(parameter))
                {                    
                    // Load forum post
                    ForumPost fp = new ForumPost(this.ForumPostDataTable.Select("PostID=" + parameter)[0]);

                    // A reply also loads its parent so the form can show what it answers.
                    if (fp.ParentPostID > 0)
                    {
                        // Has parent - get parent
                        currentForm.ParentForumPost = new ForumPost(this.ForumPostDataTable.Select("PostID=" + fp.ParentPostID.ToString())[0]);
                    }

                    // Load edit form
                    currentForm.LoadForumPostData(fp);
                    // Switching the flag makes SetFormInitialState hide the grid and show the form
                    // panel.
                    displayForumPostForm = true;
                }
                break;

            case "page":
                if (Information.IsNumeric(parameter))
                {
                    // The grid page index is zero-based, so an argument of "2" selects index 1.
                    CMSForumPostsRepeater.CurrentPageIndex = Convert.ToInt32(parameter) - 1;
                    CMSForumPostsRepeater.DataBind();
                }
                break;
        }

        // Hands the form the forum resolved in this request, which is null when lookup failed.
        currentForm.CurrentForum = mForum;

        // While a post is being handled, the forum becomes a link back to its post list.
        lblBreadCrumb.Text = GetBreadCrumbStringForForumPost();
        // Clears any message carried in from the query string once the user acts.
        this.lblInfo.Text = "";
        this.lblError.Text = "";

        // Applies the new display state now; the dataLoaded flag keeps the later PreRender call
        // from running it again.
        loadForm();
    }

    /// <summary>
    /// Event handler for deleting submission.
    /// </summary>
    /// <param name="sender">Sender of event ImageButton</param>
    /// <param name="e">Arguments of event</param>
    public void DeleteForumPost(Object sender, ImageClickEventArgs e)
    {
        // Without delete permission nothing happens here.
        if (!(ForumWebFunctions.CanDeleteRedirect()))
        {
            return;
        }

        ImageButton btn = (ImageButton)sender;

        if (btn.CommandName.ToLower() == "delete")
        {
            try
            {
                // The button's CommandArgument holds the PostID, and a non-numeric value ends up
                // in the catch as a generic error.
                int forumPostId = Int32.Parse(btn.CommandArgument);

                // Delete forum post
                ForumPost.DeleteForumPost(forumPostId);
            }
            catch (Exception ex)
            {
                // This exception message is matched to give a localized explanation with
                // ##ForumPostID## replaced by the post's ID; any other message is passed through
                // as the error text.
                if (ex.Message == "NoDeletedHasChildPosts")
                {
                    ReloadPage("", ResMan.GetString("ForumPost.NoDeletedHasChildPosts").Replace("##ForumPostID##", btn.CommandArgument));
                }
                else
                {
                    ReloadPage("", ex.Message);
                }

                return;
            }
        }

        // Redirects with the success message, which also drops the ViewState table so the list is
        // rebuilt without the deleted post.
        ReloadPage(ResMan.GetString("ForumPost.Deleted").Replace("##ForumPostID##", btn.CommandArgument), "");
    }

    #endregion


    protected void CMSForumPostsRepeater_ItemCommand(object sender, System.Web.UI.WebControls.DataGridCommandEventArgs e)
    {
        ProcessForumPostRequest(sender, e);
    }

    protected void CMSForumPostsRepeater_ItemDataBound(object sender, System.Web.UI.WebControls.DataGridItemEventArgs e)
    {
        System.Web.UI.WebControls.ImageButton btn = (System.Web.UI.WebControls.ImageButton)e.Item.FindControl("btnForumPostDelete");
        if (!(btn == null))
        {
            // The client-side handler's return value decides whether the click posts back.
            btn.Attributes.Add("OnClick", "return ForumPostConfirmDelete();");
            // Uses the localized title only if LoadResources ran earlier in the request.
            btn.Attributes.Add("title", this.titleForumPostDelete);
        }
    }

    #region "Methods"

    /// <summary>
    /// Set values to form components
    /// </summary>
    /// <param name="queryString">Query parameters</param>
    private void SetFormValues(string[] queryString)
    {
        // queryString holds the values returned by ProcessRequestQuery. The insert cases read
        // index 0 and 1, while the lookup cases read index 1.
        switch (mSelectionType)
        {    
            case ForumFunctions.SelectionTypeEnum.InsertNewByForumGroupID:
                // The forum is created only when the group exists and a code name is supplied. On
                // success the page redirects, so the rest of this request does not render.
                if (ForumWebFunctions.ForumGroupExists(int.Parse(queryString[0])))
                {                  
                    if (queryString[1] + "" != "")
                    {
                        mForum = ForumWebFunctions.CreateNewSavedForum(int.Parse(queryString[0]), queryString[1], new GeneralConnection());
                        ReloadPage(ResMan.GetString("ForumEdit.ChangesInserted"), "");
                    }
                    else
                    {
                        // Query values are HTML-encoded before being placed in the error label.
                        lblError.Text = ResMan.GetString("Forum.CodeNameNotSpecified").Replace("##ForumGroupID##", HttpUtility.HtmlEncode(queryString[0]));
                    }
                }
                else
                {
                    lblError.Text = ResMan.GetString("ForumGroupEdit.NotFoundByID").Replace("##ForumGroupID##", HttpUtility.HtmlEncode(queryString[0]));
                }
                break;

            case ForumFunctions.SelectionTypeEnum.InsertNewByForumGroupCodeName:
                if (ForumWebFunctions.ForumGroupExists(queryString[0]))
                {
                    if (queryString[1] + "" != "")
                    {
                        mForum = ForumWebFunctions.CreateNewSavedForum(queryString[0], queryString[1], new GeneralConnection());
                        ReloadPage(ResMan.GetString("ForumEdit.ChangesInserted"), "");
                    }
                    else
                    {
                        lblError.Text = ResMan.GetString("Forum.CodeNameNotSpecified").Replace("##ForumGroupID##", HttpUtility.HtmlEncode(queryString[0]));
                    }
                }
                else
                {
                    lblError.Text = ResMan.GetString("ForumGroupEdit.NotFoundByID").Replace("##ForumGroupID##", HttpUtility.HtmlEncode(queryString[0]));
                }
                break;

                case ForumFunctions.SelectionTypeEnum.ByID:
                // A non-numeric ID skips SelectData, so the empty forum fails the check below.
                if (Information.IsNumeric(queryString[1]))
                {
                    CurrentForum.SelectData(Convert.ToInt32(queryString[1]));
                }
                // The empty branch means success: the forum is loaded and has a nonzero ID.
                if ((mForum != null) && (mForum.IsEmpty() == false) && (mForum.ForumID != 0))
                {
                }
                else
                {
                    lblError.Text = ResMan.GetString("ForumEdit.NotFoundByID").Replace("##ForumID##", HttpUtility.HtmlEncode(queryString[1]));
                    mForum = null;
                }
                break;

            case ForumFunctions.SelectionTypeEnum.ByCodeName:
                CurrentForum.SelectData(queryString[1]);
                // Reading CurrentForum on the previous line has created mForum, so it can be
                // checked here without a null test.
                if ((mForum.IsEmpty() == false) && (mForum.ForumID != 0))
                {
                }
                else
                {
                    lblError.Text = ResMan.GetString("ForumEdit.NotFoundByCodeName").Replace("##ForumCodeName##", HttpUtility.HtmlEncode(queryString[1]));
                    mForum = null;
                }
                break;

            case ForumFunctions.SelectionTypeEnum.ByIDPath:

                TreeProvider provider = null;
                Kentico.CMS.TreeEngine.TreeNode node = null;
                string IDPath = queryString[1];

                provider = Functions.GetTreeProvider();

                // First tries the path as a forum document in the content tree.
                node = provider.SelectSingleNode(IDPath, TreePathTypeEnum.Explicit, "CMSForums.Forum");

                if (node != null)
                {
                    StateIDPath = IDPath;

                    // Builds the forum from the document's data row instead of a database lookup
                    // by ID.
                    mForum = new Forum(node.DataRow);

                    node = null;

                    if ((mForum != null) && (mForum.IsEmpty() == false) && (mForum.ForumID != 0))
                    {
                    }
                    else
                    {
                        lblError.Text = ResMan.GetString("ForumEdit.NotFoundByIDPath").Replace("##ForumIDPath##", HttpUtility.HtmlEncode(IDPath));
                        mForum = null;
                    }
                }
                else
                {
                    // If the path points to a forum group instead, the empty CurrentForum is used,
                    // so an empty forum is shown for that group.
                    node = provider.SelectSingleNode(IDPath, TreePathTypeEnum.Explicit, "CMSForums.ForumGroup");
                    if (node != null)
                    {
                        StateIDPath = IDPath;
                        mForum = CurrentForum;
                    }
                    else
                    {
                        lblError.Text = ResMan.GetString("ForumEdit.NotFoundParentIDPath").Replace("##ForumParentIDPath##", HttpUtility.HtmlEncode(IDPath));
                        mForum = null;
                    }
                }               
                provider = null;
                break;
        }

        // Every case that leaves a forum here stores its ID and fills the name labels; otherwise
        // the whole form is hidden later.
        if (mForum != null)
        {
            StateID = mForum.ForumID;
            LoadObjectToForm();
        }
        else
        {
            mShowForm = false;
        }
    }

    /// <summary>
    /// Loads object to form (control)
    /// </summary>
    private void LoadObjectToForm()
    {
        this.lblForumDisplayName.Text = CurrentForum.ForumDisplayName;
        this.lblForumDescription.Text = CurrentForum.ForumDescription;

        CMSForumPostsRepeater.Visible = true;
    }

    /// <summary>
    /// Sets initial state of form
    /// </summary>
    private void SetFormInitialState()
    {
        // Labels are shown only when they hold text other than whitespace.
        lblError.Visible = lblError.Text.Trim().Length > 0;
        lblInfo.Visible = this.lblInfo.Text.Trim().Length > 0;

		if(mShowForm) 
        {
		    CMSForumPostsRepeater.Visible = !this.displayForumPostForm;
		    // The post form is shown only while the forum is open, even if the flag is set, and
		    // the closed notice is shown otherwise.
		    this.panForumPostForm.Visible = CurrentForum.ForumOpen & this.displayForumPostForm;
		    lblForumClosedInfo.Visible = !(CurrentForum.ForumOpen);

		    // Runs after visibility is set because it fills the closed notice only when that label
		    // is visible.
		    LoadResources();

		    if (!(this.displayForumPostForm))
		    {
			    // Writes the localized delete confirmation into a hidden field with a fixed id.
			    // LoadResources must come first, or the field would hold the resource key.
			    this.ltlScript.Text = "<input type=\"hidden\" id=\"confirmationTextForumPost\" value=\"" + this.confirmForumPostDelete + "\">";

			    // Permissions are reloaded only in list mode. In form mode they keep whatever the
			    // command handler set.
			    LoadPermisions();
            }

            // The add link appears only in list mode and only when the forum is open.
            panAddPost.Visible = CMSForumPostsRepeater.Visible && mCanCreateForumPost;

			// Show breadcrumbs
			if (CMSForumPostsRepeater.Visible)
			{
				lblBreadCrumb.Text = this.GetBreadCrumbStringForForum();
			}
		}
		else
		{
			HideForm();
		}
    }


    /// <summary>
    /// Hide all form elements
    /// </summary>
    private void HideForm()
    {
        CMSForumPostsRepeater.Visible = false;
        panForumPostForm.Visible = false;
        lblForumClosedInfo.Visible = false;
    }

    /// <summary>
    /// Loads permisions
    /// </summary>
    private void LoadPermisions()
    {
        // Creating depends only on the forum being open, while modify and delete rights come from
        // ForumWebFunctions.
        mCanCreateForumPost = CurrentForum.ForumOpen;
        mCanModifyForumPost = ForumWebFunctions.CanModify();
        mCanDeleteForumPost = ForumWebFunctions.CanDelete();
    }

    /// <summary>
    /// Reloads current page
    /// </summary>
    /// <param name="info">Info message</param>
    /// <param name="err">Eroor message</param>
    private void ReloadPage(string info, string err)
    {
        // Always returns to the current forum by ID. Messages are URL-encoded here and decoded
        // again in ProcessRequestQuery.
        string redirectUrl = Functions.GetRawPath() + "?forumid=" + this.CurrentForum.ForumID.ToString();

        if ((info + "") != "")
        {
            redirectUrl += "&forumpostsinfomsg=" + HttpUtility.UrlEncode(info);
        }
        if ((err + "") != "")
        {
            redirectUrl += "&forumpostserrormsg=" + HttpUtility.UrlEncode(err);
        }

        // Ends processing of this request; the next GET starts with no ViewState and rebuilds the
        // post table.
        Response.Redirect(redirectUrl);
    }


    /// <summary>
    /// Processes query parameters
    /// </summary>
    private string[] ProcessRequestQuery()
    {
      string fpInfo = Functions.RequestQueryString("forumpostsinfomsg");
      if ((fpInfo + "") != "")
      {
          // Decoded from the URL, then HTML-encoded before display.
          lblInfo.Text = HttpUtility.HtmlEncode(HttpUtility.UrlDecode(fpInfo));
      }

      string fpError = Functions.RequestQueryString("forumpostserrormsg");
      if ((fpError + "") != "")
      {
          lblError.Text = HttpUtility.HtmlEncode(HttpUtility.UrlDecode(fpError));
      }

        // The returned array and mSelectionType together tell SetFormValues which lookup or insert
        // to perform.
        return ForumWebFunctions.ProcessRequestQueryList(Request, "forum", "forumgroup", ref mSelectionType);
    }


    /// <summary>
    /// Returns part of breadcrubm string with link to forum group
    /// </summary>
    private string GetBreadCrumbStringForForumGroup()
    {
        StringBuilder sb = new StringBuilder();

        sb.Append("<a href=\"");
		sb.Append(Functions.GetRawPath());
        sb.Append("\"");
        sb.Append(" class=\"CMSBreadCrumbsLink\">");
        // The group link points to the raw page path with no query string.
        sb.Append(CurrentForum.GetForumGroup().GroupDisplayName);
        sb.Append("</a> ");

        return sb.ToString(); 
    }

    /// <summary>
    /// Returns forum breadcrumb string.
    /// </summary>
    private string GetBreadCrumbStringForForum()
    {
        StringBuilder sb = new StringBuilder();
        sb.Append(this.GetBreadCrumbStringForForumGroup());
        // The encoded ">" separates the group from the current forum.
        sb.Append("&gt; ");

        sb.Append("<span class=\"CMSBreadCrumbsCurrentItem\">");
        sb.Append(CurrentForum.ForumDisplayName);
        sb.Append("</span> "); 
        
        return sb.ToString(); 
    }

    /// <summary>
    /// Returns forum post breadcrumb string.
    /// </summary>
    private string GetBreadCrumbStringForForumPost()
    {
        StringBuilder sb = new StringBuilder();
        sb.Append(this.GetBreadCrumbStringForForumGroup());
        sb.Append("&gt; ");

        sb.Append("<a href=\"");
		sb.Append(Functions.GetRawPath());
        sb.Append("?forumid=");
        sb.Append(CurrentForum.ForumID);
        sb.Append("\"");
        sb.Append(" class=\"CMSBreadCrumbsLink\">");
        sb.Append(CurrentForum.ForumDisplayName);
        sb.Append("</a> ");        

        return sb.ToString();
    }

    /// <summary>
    /// Loads default localized resources
    /// </summary>
    private void LoadResources()
    {
        this.titleForumPostAdd = ResMan.GetString(this.titleForumPostAdd);
        this.titleForumPostReply = ResMan.GetString(this.titleForumPostReply);
        this.titleForumPostEdit = ResMan.GetString(this.titleForumPostEdit);
        this.titleForumPostDelete = ResMan.GetString(this.titleForumPostDelete);
        this.titleForumPostAuthor = ResMan.GetString(this.titleForumPostAuthor);
        this.titleForumPostTime = ResMan.GetString(this.titleForumPostTime);
        this.titleForumPostSubject = ResMan.GetString(this.titleForumPostSubject);
        this.titleForumPost = ResMan.GetString(this.titleForumPost);
        this.confirmForumPostDelete = ResMan.GetString(this.confirmForumPostDelete);
        
		if (lblForumClosedInfo.Visible)
		{
			this.lblForumClosedInfo.Text = ResMan.GetString("ForumPosts.ForumClosedInfo");
		}
	}


    #endregion


    #region "Override methods"

    protected override void OnInit(System.EventArgs e)
    {

        InitializeComponent();

        base.OnInit(e);
    }

    private void InitializeComponent()
    {
        this.Load += new System.EventHandler(this.Page_Load);
        this.CMSForumPostsRepeater.ItemCommand += new System.Web.UI.WebControls.DataGridCommandEventHandler(this.CMSForumPostsRepeater_ItemCommand);
        this.CMSForumPostsRepeater.ItemDataBound += new System.Web.UI.WebControls.DataGridItemEventHandler(this.CMSForumPostsRepeater_ItemDataBound);
    }

    #endregion


    #region "Methods"

    protected string GetPostStartIndent(object idPath)
    {
        string path = (string)idPath;
        string[] IDs = path.Split('/');

        // Subtract level of current post and path
        int indent = IDs.GetLength(0) - 3;
        // The number of parts minus three gives the nesting depth. "/1/5" splits into three parts
        // and gives no indent, while "/1/5/9" splits into four and gives one div. A path with
        // fewer than three parts gives an empty string, because the loop does not run.
        if (indent == 0)
        {
            return null;
        }

        // Add div
        string returnStr = "";
        for (int i = 1; i <= indent; i++)
        {
            returnStr += "<div class=\"PostIndent\">";
        }

        return returnStr;
    }


    /// <summary>
    /// Mirrors GetPostStartIndent with the same depth arithmetic, so each opened indent div is
    /// closed.
    /// </summary>
    protected string GetPostEndIndent(object idPath)
    {
        string path = (string)idPath;
        string[] IDs = path.Split('/');

        // Subtract level of current post and path
        int indent = IDs.GetLength(0) - 3;
        if (indent == 0)
        {
            return null;
        }

        // Add div
        string returnStr = "";
        for (int i = 1; i <= indent; i++)
        {
            returnStr += "</div>";
        }

        return returnStr;
    }

    /// <summary>
    /// Flips the flag before choosing, so starting from true the first post gets "ForumPost" and
    /// the second "ForumPostAlternating".
    /// </summary>
    protected string GetPostClass()
    {
        alternatingPost = !alternatingPost;
        if (!alternatingPost)
        {
            return "ForumPost";
        }
        else
        {
            return "ForumPostAlternating";
        }
    }

    #endregion


    /// <summary>
    /// Gets or sets the AllowPaging property.
    /// </summary>
    public virtual bool AllowPaging
    {
      get
      {
        return CMSForumPostsRepeater.AllowPaging;
      }
      set
      {
        CMSForumPostsRepeater.AllowPaging = value;
      }
    }
    /// <summary>
    /// Gets or sets the PageSize property.
    /// </summary>
    public virtual int PageSize
    {
      get
      {
        return CMSForumPostsRepeater.PageSize;
      }
      set
      {
        CMSForumPostsRepeater.PageSize = value;
      }
    }


    /// <summary>
    /// Per-instance, so the alternation starts again on every request.
    /// </summary>
    private bool alternatingPost = true;
}
}
