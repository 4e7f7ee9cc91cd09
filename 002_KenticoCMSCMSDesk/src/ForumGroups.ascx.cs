/*
 * Lists forum groups with their forums in a repeater and handles deleting groups and forums,
 * adding a forum to a group, and showing status messages. Each load while the control is visible
 * reads info and error messages from the query string into labels and loads permission flags. It
 * resolves resource keys on the first request and then rebinds the group repeater with the
 * CMSForums.ForumGroup.SelectList query. Delete handlers check permission and delete through
 * ForumGroup or Forum on the repeater's connection. They report the outcome by redirecting back to
 * the same path with the message in the query string, where the next load picks it up. The
 * resource fields start as keys and LoadResources replaces them with text, which the item-bound
 * handlers read.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Xml.XPath;
using System.Xml.Xsl;
using System.Xml.Schema;
using System.Data.SqlClient;


using Kentico.CMS.Forums;
using Kentico.CMS.Mailer;

namespace Kentico.CMS.CMSDesk
{
    /// <summary>
    /// Summary description for Forum_Groups.
    /// </summary>
    public class ForumGroups : System.Web.UI.UserControl
    {
        protected System.Web.UI.WebControls.Label lblInfo;
        protected System.Web.UI.WebControls.Label lblError;
        protected Kentico.CMS.CMSControls.QueryRepeater CMSForumsForumGroupList;
        protected System.Web.UI.WebControls.Literal ltlConfirmScript;

        /// <summary>
        /// Page load method.
        /// </summary>
        protected void Page_Load(object sender, EventArgs e)
        {
            // A hidden instance skips message handling and data binding entirely.
            if (this.Visible)
            {
                SetFormValues(ProcessRequestQuery());
                SetFormInitialState();

                // SetFormInitialState runs first so that, on a first request, ItemDataBound reads
                // resolved titles rather than resource keys.
                CMSForumsForumGroupList.QueryName = "CMSForums.ForumGroup.SelectList";
                CMSForumsForumGroupList.DataBind();
            }
        }

        /// <summary>
        /// Hides a repeater whose bound DataView is null or has no rows and shows it otherwise. The
        /// sender must be a QueryRepeater whose DataSource is a DataView, or the casts throw.
        /// </summary>
        protected void HideEmptyQueryRepeater(Object sender, System.EventArgs e)
        {
            Kentico.CMS.CMSControls.QueryRepeater rpt = (Kentico.CMS.CMSControls.QueryRepeater)sender;
            DataView dv = (DataView)rpt.DataSource;

            if ((dv == null) || (dv.Count == 0))
            {
                rpt.Visible = false;
            }
            else
            {
                rpt.Visible = true;
            }
        }

        /// <summary>
        /// For a non-empty DataView, recalculates statistics for every ForumID in it through
        /// Forum.UpdateStats on the repeater's connection, writing each ID to the response. An
        /// empty view hides the repeater, and any exception is written to the response as text
        /// instead of propagating.
        /// </summary>
        protected void HideEmptyQueryRepeater_Update(Object sender, System.EventArgs e)
        {
            Kentico.CMS.CMSControls.QueryRepeater rpt = (Kentico.CMS.CMSControls.QueryRepeater)sender;
            DataView dv = (DataView)rpt.DataSource;

            if (dv != null)
            {
                try
                {
                    if (dv.Count == 0)
                    {
                        Response.Write("Count - " + dv.Count.ToString() + "<br>");
                        rpt.Visible = false;
                    }
                    else
                    {
                        foreach (DataRowView dr in dv)
                        {
                            Response.Write("dr(ForumID) - " + Convert.ToString(dr["ForumID"]) + "<br>");
                            Kentico.CMS.DataEngine.GeneralConnection cn = rpt.GeneralConnection;
                            Forum.UpdateStats(Convert.ToInt32(dr["ForumID"]), cn);
                        }
                    }
                }
                catch (Exception exc)
                {
                    Response.Write(exc.Message + "<br>");
                }
            }
        }


        /// <summary>
        /// Only data rows (Item and AlternatingItem) get the delete confirmation and the localized
        /// add-forum text; header, footer and separator items are left untouched.
        /// </summary>
        protected void CMSForumsForumGroupList_ItemDataBound(object sender, RepeaterItemEventArgs e)
        {
            switch (e.Item.ItemType)
            {
                case ListItemType.AlternatingItem:
                case ListItemType.Item:
                    ImageButton btnForumGroupDelete = (ImageButton)e.Item.FindControl("btnForumGroupDelete");
                    if (btnForumGroupDelete != null)
                    {
                        // If the client confirmation returns false, the onclick returns false and
                        // the image button does not submit, so the server delete handler never
                        // runs.
                        btnForumGroupDelete.Attributes.Add("OnClick", "return ForumGroupConfirmDelete();");
                        btnForumGroupDelete.Attributes.Add("title", titleForumGroupDelete);
                    }
                    LinkButton btnAddForum = (LinkButton)e.Item.FindControl("btnAddForum");
                    if (btnAddForum != null)
                    {
                        btnAddForum.Text = ResMan.GetString("ForumGroups.TitleAddForum");
                    }
                    break;
            }
        }

        /// <summary>
        /// Applies the same confirmation wiring to the inner forum rows; it expects every data row
        /// to contain a btnForumDelete control.
        /// </summary>
        protected void CMSForumsForumList_ItemDataBound(object sender, RepeaterItemEventArgs e)
        {
            ImageButton btnForumDelete = null;
            switch (e.Item.ItemType)
            {
                case ListItemType.AlternatingItem:
                case ListItemType.Item:
                    btnForumDelete = (ImageButton)e.Item.FindControl("btnForumDelete");
                    btnForumDelete.Attributes.Add("OnClick", "return ForumConfirmDelete();");
                    btnForumDelete.Attributes.Add("title", titleForumDelete);
                    break;
            }
        }

        /// <summary>
        /// When CanDeleteRedirect returns false, the handler stops without deleting or reloading.
        /// Only a CommandName of "delete", in any letter case, triggers the delete, and
        /// CommandArgument is parsed as the group ID.
        /// </summary>
        public void DeleteForumGroup(object sender, System.Web.UI.ImageClickEventArgs e)
        {
            if (!ForumWebFunctions.CanDeleteRedirect())
            {
                return;
            }

            ImageButton btnDelete = (ImageButton)sender;
            if (btnDelete.CommandName.ToLower() == "delete")
            {
                try
                {
                    int forumGroupID = int.Parse(btnDelete.CommandArgument);
                    Kentico.CMS.DataEngine.GeneralConnection cn = CMSForumsForumGroupList.GeneralConnection;
                    ForumGroup.DeleteForumGroup(forumGroupID, cn);
                }
                catch (Exception ex)
                {
                    // A "NoDeletedHasForums" exception message maps to a localized text with the
                    // group ID filled in; any other message is shown unchanged. The return keeps
                    // the success redirect below from running.
                    if (ex.Message == "NoDeletedHasForums")
                    {
                        ReloadPage("", ResMan.GetString("ForumGroup.NoDeletedHasForums").Replace("##ForumGroupID##", btnDelete.CommandArgument));
                    }
                    else
                    {
                        ReloadPage("", ex.Message);
                    }
                    return;
                }
            }
            // Example: for CommandArgument "5", the ##ForumGroupID## placeholder becomes 5 in the
            // info message.
            ReloadPage(ResMan.GetString("ForumGroup.Deleted").Replace("##ForumGroupID##", btnDelete.CommandArgument), "");
        }

        /// <summary>
        /// Mirrors DeleteForumGroup for a single forum, using the group repeater's connection and
        /// mapping "NoDeletedHasForumPosts" to its localized message.
        /// </summary>
        public void DeleteForum(object sender, System.Web.UI.ImageClickEventArgs e)
        {
            if (!ForumWebFunctions.CanDeleteRedirect())
            {
                return;
            }

            ImageButton btnDelete = (ImageButton)sender;
            if (btnDelete.CommandName.ToLower() == "delete")
            {
                try
                {
                    int forumID = int.Parse(btnDelete.CommandArgument);
                    Kentico.CMS.DataEngine.GeneralConnection cn = CMSForumsForumGroupList.GeneralConnection;
                    Forum.DeleteForum(forumID, cn);
                }
                catch (Exception ex)
                {
                    if (ex.Message == "NoDeletedHasForumPosts")
                    {
                        ReloadPage("", ResMan.GetString("Forum.NoDeletedHasForumPosts").Replace("##ForumID##", btnDelete.CommandArgument));
                    }
                    else
                    {
                        ReloadPage("", ex.Message);
                    }
                    return;
                }
            }
            ReloadPage(ResMan.GetString("Forum.Deleted").Replace("##ForumID##", btnDelete.CommandArgument), "");
        }

        /// <summary>
        /// Redirects to the forum edit page with the group ID from the command argument, for
        /// example forumgroupid=3.
        /// </summary>
        public void AddForum(object sender, System.Web.UI.WebControls.CommandEventArgs e)
        {
            System.Web.HttpContext.Current.Response.Redirect(Functions.GetCMSDeskPath() + "/Tools/Forums/ForumEdit.aspx?forumgroupid=" + Convert.ToString(e.CommandArgument));
        }


        /// <summary>
        /// Sets values to the form.
        /// </summary>
        private void SetFormValues(string[] queryStrings)
        {
            // Messages come from the query string only on the first request. A postback clears
            // them, so a message from an earlier redirect is not shown again after another action.
            if (!Page.IsPostBack)
            {
                // Encoding keeps message text taken from the query string from being rendered as
                // HTML.
                lblInfo.Text = HttpUtility.HtmlEncode(queryStrings[0]);
                lblError.Text = HttpUtility.HtmlEncode(queryStrings[1]);
            }
            else
            {
                lblInfo.Text = "";
                lblError.Text = "";
            }
        }

        /// <summary>
        /// Sets form initial state.
        /// </summary>
        private void SetFormInitialState()
        {

            // A label is shown only when its text contains non-whitespace characters.
            lblError.Visible = lblError.Text.Trim().Length > 0;
            lblInfo.Visible = lblInfo.Text.Trim().Length > 0;

            // Permissions are loaded on every request, including postbacks.
            LoadPermisions();
            if (!Page.IsPostBack)
            {
                LoadResources();

                // This must follow LoadResources, because before that call the confirmation fields
                // still hold resource keys, not text.
                ltlConfirmScript.Text = "<input type=\"hidden\" id=\"confirmationTextForumGroup\" value=\"" + confirmForumGroupDelete + "\">";
                ltlConfirmScript.Text += "<input type=\"hidden\" id=\"confirmationTextForum\" value=\"" + confirmForumDelete + "\">";
            }
        }

        private void LoadPermisions()
        {
            mCanCreateForum = ForumWebFunctions.CanCreate();
            mCanModifyForum = ForumWebFunctions.CanModify();
            mCanDeleteForum = ForumWebFunctions.CanDelete();
            // Group modify and delete rights are not checked separately; they copy the forum
            // rights.
            mCanModifyForumGroup = mCanModifyForum;
            mCanDeleteForumGroup = mCanDeleteForum;
        }

        /// <summary>
        /// Builds the redirect URL from the current raw path plus whichever messages are non-empty.
        /// Info alone gives "?forumgroupsinfomsg=X", both give
        /// "?forumgroupsinfomsg=X&amp;forumgroupserrormsg=Y", error alone gives
        /// "?forumgroupserrormsg=Y", and neither leaves just "?". Appending "" turns null into
        /// empty, so null and empty are treated alike.
        /// </summary>
        private void ReloadPage(string info, string err)
        {
            string url = null;
            url = Functions.GetRawPath() + "?";
            if (info + "" != "")
            {
                url += "forumgroupsinfomsg=" + info;
                if (err + "" != "")
                {
                    url += "&forumgroupserrormsg=" + err;
                }
            }
            else if (err + "" != "")
            {
                url += "forumgroupserrormsg=" + err;
            }
            // The redirect makes the browser request the page again, and ProcessRequestQuery reads
            // the messages on that next load.
            HttpContext.Current.Response.Redirect(url);
        }

        /// <summary>
        /// Returns a two-element array: index 0 holds the info message and index 1 the error
        /// message. An absent or empty parameter leaves its slot null.
        /// </summary>
        private string[] ProcessRequestQuery()
        {
            string queryString = null;
            string[] queryStrings = new string[2];

            queryString = Functions.RequestQueryString("forumgroupsinfomsg");
            if (queryString != null && queryString != "")
            {
                queryStrings[0] = queryString;
            }
            queryString = Functions.RequestQueryString("forumgroupserrormsg");
            if (queryString != null && queryString != "")
            {
                queryStrings[1] = queryString;
            }
            queryString = null;
            return queryStrings;
        }

        /// <summary>
        /// Overwrites each key field with its localized text, so it must run at most once per
        /// request; a second call would look up the text itself as a key.
        /// </summary>
        private void LoadResources()
        {
            titleForumGroupEdit = ResMan.GetString(titleForumGroupEdit);
            titleForumGroupDelete = ResMan.GetString(titleForumGroupDelete);

            titleForumAdd = ResMan.GetString(titleForumAdd);
            titleForumEdit = ResMan.GetString(titleForumEdit);
            titleForumDelete = ResMan.GetString(titleForumDelete);

            titleForumListForum = ResMan.GetString(titleForumListForum);
            titleForumListThreads = ResMan.GetString(titleForumListThreads);
            titleForumListPosts = ResMan.GetString(titleForumListPosts);
            titleForumListLastPost = ResMan.GetString(titleForumListLastPost);
            confirmForumGroupDelete = ResMan.GetString(confirmForumGroupDelete);
            confirmForumDelete = ResMan.GetString(confirmForumDelete);
        }

        #region "Variables"

        //resource strings IDs
        //rep - forums
        protected string titleForumGroupEdit = "ForumGroups.TitleForumGroupEdit";
        /// <summary>
        /// Each of these fields starts as a resource key and, after LoadResources on a first
        /// request, holds the localized text.
        /// </summary>
        protected string titleForumGroupDelete = "ForumGroups.TitleForumGroupDelete";
        protected string confirmForumGroupDelete = "ForumGroup.ConfirmDelete";

        protected string titleForumAdd = "ForumGroups.TitleAddForum";
        protected string titleForumEdit = "ForumGroups.TitleForumEdit";
        protected string titleForumDelete = "ForumGroups.TitleForumDelete";
        protected string confirmForumDelete = "Forum.ConfirmDelete";

        protected string titleForumListForum = "ForumGroups.TitleForumListForum";
        protected string titleForumListThreads = "ForumGroups.TitleForumListThreads";
        protected string titleForumListPosts = "ForumGroups.TitleForumListPosts";
        protected string titleForumListLastPost = "ForumGroups.TitleForumListLastPost";

        // permisions for user if can use actions
        private bool mCanCreateForum = false;
        /// <summary>
        /// Filled by LoadPermisions on every load and exposed read-only through the protected
        /// properties below.
        /// </summary>
        private bool mCanModifyForum = false;
        private bool mCanDeleteForum = false;
        private bool mCanModifyForumGroup = false;
        private bool mCanDeleteForumGroup = false;

        #endregion

        #region "Properties"

        protected bool CanCreateForum
        {
            get
            {
                return mCanCreateForum;
            }
        }
        protected bool CanModifyForum
        {
            get
            {
                return mCanModifyForum;
            }
        }
        protected bool CanDeleteForum
        {
            get
            {
                return mCanDeleteForum;
            }
        }
        protected bool CanModifyForumGroup
        {
            get
            {
                return mCanModifyForumGroup;
            }
        }
        protected bool CanDeleteForumGroup
        {
            get
            {
                return mCanDeleteForumGroup;
            }
        }

        #endregion

        protected override void OnInit(EventArgs e)
        {
            InitializeComponent();
            base.OnInit(e);
        }

        /// <summary>
        /// Initializes the Component
        /// </summary>
        private void Page_Init(object sender, EventArgs e)
        {
            InitializeComponent();        
        }

        private void InitializeComponent()
        {
            this.Load += new System.EventHandler(this.Page_Load);
            this.CMSForumsForumGroupList.ItemDataBound += new RepeaterItemEventHandler(this.CMSForumsForumGroupList_ItemDataBound);
        }

    }
}
