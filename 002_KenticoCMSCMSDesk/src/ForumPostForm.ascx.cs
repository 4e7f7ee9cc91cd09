/*
 * Edits an existing forum post or composes a new one, optionally as a reply shown under its parent
 * post. The host sets CurrentForum and ParentForumPost or calls LoadForumPostData. The setters
 * copy the forum ID, moderation flag, parent ID and ID path into view state so they survive
 * postbacks, and they fill the parent panel and set email field visibility. On each load,
 * SetFormValues prefills an authenticated user's name and email and restores the parent post from
 * its stored ID. btnOK_Click updates the post when PostID is set or inserts a new one, sends a
 * notification mail for new posts when both addresses are configured, and redirects back with a
 * result message in the query string.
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

using Kentico.CMS.Forums;

namespace Kentico.CMS.CMSDesk
{
    public class ForumPostForm : System.Web.UI.UserControl
    {
        protected System.Web.UI.WebControls.Label lblUserName;
        protected System.Web.UI.WebControls.TextBox txtUserName;
        protected System.Web.UI.WebControls.Label lblUserEmail;
        protected System.Web.UI.WebControls.TextBox txtUserEmail;
        protected System.Web.UI.WebControls.Label lblSubject;
        protected System.Web.UI.WebControls.TextBox txtSubject;
        protected System.Web.UI.WebControls.Label lblMessage;
        protected System.Web.UI.WebControls.TextBox txtMessage;
        protected System.Web.UI.WebControls.Button btnOK;
        protected System.Web.UI.WebControls.Label lblParentAuthorTitle;
        protected System.Web.UI.WebControls.Label lblParentAuthorValue;
        protected System.Web.UI.WebControls.HyperLink aaa;
        protected System.Web.UI.WebControls.Label lblParentTimeTitle;
        protected System.Web.UI.WebControls.Label lblParentTimeValue;
        protected System.Web.UI.WebControls.Label lblParentSubjectTitle;
        protected System.Web.UI.WebControls.Label lblParentSubjectValue;
        protected System.Web.UI.WebControls.Label lblParentTextValue;
        protected System.Web.UI.WebControls.HyperLink hypAuthorEmail;
        protected System.Web.UI.WebControls.Panel panParentPost;
        protected System.Web.UI.WebControls.Button btnCancel;

        #region "Variables"

        /// <summary>
        /// Held only for the current request; view state keeps the IDs across postbacks.
        /// </summary>
        private Forum mForum = null;
        private ForumPost mParentForumPost = null;

        #endregion


        #region "Properties"

        public Forum CurrentForum
        {
            get
            {
                return mForum;
            }
            set
            {
                // Must not be null, because ProcessForum reads the forum's fields.
                mForum = value;
                ProcessForum();
            }
        }

        public ForumPost ParentForumPost
        {
            get
            {
                return mParentForumPost;
            }
            set
            {
                // Null hides the parent panel; a post fills the panel and recomputes the ID path.
                mParentForumPost = value;
                ProcessParentForumPost();
            }
        }

        /// <summary>
        /// Path given to a new post. Without a stored value it falls back to "/0/" plus the forum
        /// ID, for example "/0/7" for forum 7.
        /// </summary>
        public string ParentIDPath
        {
            get
            {
                if (ViewState["ParentIDPath"] == null)
                {
                    return "/0/" + this.ForumID.ToString(); ;
                }
                return Convert.ToString(ViewState["ParentIDPath"]);
            }
        }

        /// <summary>
        /// Returns 0 when no forum has been stored.
        /// </summary>
        public int ForumID
        {
            get
            {
                if (ViewState["ForumID"] == null)
                {
                    return 0;
                }
                return Convert.ToInt32(ViewState["ForumID"]);
            }
            set
            {
                ViewState["ForumID"] = value;
            }
        }

        /// <summary>
        /// A positive value switches btnOK_Click, btnCancel_Click and ProcessForum to edit mode; 0
        /// means a new post.
        /// </summary>
        public int PostID
        {
            get
            {
                if (ViewState["PostID"] == null)
                {
                    return 0;
                }
                return Convert.ToInt32(ViewState["PostID"]);
            }
            set
            {
                ViewState["PostID"] = value;
            }
        }

        /// <summary>
        /// Written by its setter and by ProcessParentForumPost; 0 means the post has no parent.
        /// </summary>
        public int ParentPostID
        {
            get
            {
                if (ViewState["ParentPostID"] == null)
                {
                    return 0;
                }
                return Convert.ToInt32(ViewState["ParentPostID"]);
            }
            set
            {
                ViewState["ParentPostID"] = value;
            }
        }

        /// <summary>
        /// Copied from the forum by ProcessForum; false when no forum was set.
        /// </summary>
        protected bool ForumModerated
        {
            get
            {
                if (ViewState["ForumModerated"] == null)
                {
                    return false;
                }
                return Convert.ToBoolean(ViewState["ForumModerated"]);
            }
        }

        #endregion


        #region "Events"

        /// <summary>
        /// Page load.
        /// </summary>
        protected void Page_Load(object sender, EventArgs e)
        {
            // Runs on every request, including postbacks, and before the button click handlers in
            // the page lifecycle.
            SetFormValues();
            LoadResources();
        }

        /// <summary>
        /// Handles click on btnOK
        /// </summary>
        protected void btnOK_Click(object sender, EventArgs e)
        {
            // prepares object for forum post
            ForumPost newForumPost = null;
            // An existing post is reloaded by ID and keeps its forum, parent, path and time; only
            // the four text fields below change.
            if (PostID > 0)
            {
                newForumPost = new ForumPost(PostID, new Kentico.CMS.DataEngine.GeneralConnection(Functions.GetConnectionString()));
            }
            else
            {
                newForumPost = new ForumPost(new Kentico.CMS.DataEngine.GeneralConnection(Functions.GetConnectionString()));
                newForumPost.PostForumID = ForumID;
                if (ParentPostID > 0)
                {
                    newForumPost.ParentPostID = ParentPostID;
                }
                // The stored path ends with the parent's ID, or with group and forum for a
                // top-level post; the new post's own ID is not part of it.
                newForumPost.PostIDPath = ParentIDPath;
                newForumPost.PostTime = DateTime.Now;
            }
            newForumPost.PostUserName = txtUserName.Text;
            newForumPost.PostUserEmail = txtUserEmail.Text;
            newForumPost.PostSubject = txtSubject.Text;
            newForumPost.PostText = txtMessage.Text;
            // In an unmoderated forum the approver ID is set to 0 on every save; in a moderated
            // one it stays as loaded, or at the new object's default.
            if (!ForumModerated)
            {
                newForumPost.PostApprovedByUserID = 0;
            }

            string msg = null; 
            if (PostID > 0)
            {
                newForumPost.Update();
                msg = "ForumPost.Modified";
            }
            else
            {
                // saves post in database
                newForumPost.Insert(); ;

                // The forum is loaded again by ID to pick the message and decide whether to send
                // mail.
                Forum f = new Forum(ForumID);
                if (f.ForumModerated)
                {
                    msg = "ForumPost.CreatedNewModeratedPost";
                }

                // Appending "" turns null into empty, so mail is sent only when the forum has
                // recipients and the CMSSendForumPostsFrom application setting is non-empty.
                if (f.ForumSendEmailsTo + "" != "" && System.Configuration.ConfigurationSettings.AppSettings["CMSSendForumPostsFrom"] + "" != "")
                {
                    // Eight name/value pairs fill the NewForumPost mail template; postinfo carries
                    // the approval note only for moderated forums.
                    string[,] parameters = new string[8, 2];
                    string posttype = "";
                    if (f.ForumModerated)
                    {
                        posttype = ResMan.GetString("ForumPost.EmailApprovePost");
                    }
                    parameters[0, 0] = "username";
                    parameters[0, 1] = txtUserName.Text;
                    parameters[1, 0] = "posttime";
                    parameters[1, 1] = Convert.ToString(newForumPost.PostTime);
                    parameters[2, 0] = "useremail";
                    parameters[2, 1] = txtUserEmail.Text;
                    parameters[3, 0] = "postsubject";
                    parameters[3, 1] = txtSubject.Text;
                    parameters[4, 0] = "postmessage";
                    parameters[4, 1] = txtMessage.Text;
                    parameters[5, 0] = "postid";
                    parameters[5, 1] = newForumPost.PostID.ToString();
                    parameters[6, 0] = "forumname";
                    parameters[6, 1] = f.ForumDisplayName;
                    parameters[7, 0] = "postinfo";
                    parameters[7, 1] = posttype;

                    Kentico.CMS.Mailer.MailTemplateSender.SendPage(MetadataEngine.MetadataProvider.GetMetadataPath() + "\\_MailTemplates\\NewForumPost", System.Configuration.ConfigurationSettings.AppSettings["CMSSendForumPostsFrom"], f.ForumSendEmailsTo, "", ResMan.GetString("ForumPost.EmailSubject") + txtSubject.Text, parameters);
                }
            }
            // The message's ##ForumPostID## placeholder is replaced with the post's ID, for
            // example 42.
            ReloadPage(ResMan.GetString(msg).Replace("##ForumPostID##", newForumPost.PostID.ToString()), "");
        }

        /// <summary>
        /// Handles click on btnCancel
        /// </summary>
        protected void btnCancel_Click(object sender, EventArgs e)
        {
            // Editing reports that the post with this ID was not changed; composing reports that
            // nothing was added.
            if (PostID > 0)
            {
                ReloadPage(ResMan.GetString("ForumPost.NoChange").Replace("##ForumPostID##", PostID.ToString()), "");
            }
            else
            {
                ReloadPage(ResMan.GetString("ForumPost.NoAdded"), "");
            }
        }

        #endregion


        #region "Methods"

        /// <summary>
        /// Fills the form from a post and records its ID, so the next OK updates that post instead
        /// of inserting a new one. With refreshParents, the parent is loaded before the forum, so
        /// ProcessForum sees the parent set and keeps the parent's path. showParentPost is applied
        /// last and overrides the visibility the parent setter chose.
        /// </summary>
        public void LoadForumPostData(ForumPost post, bool refreshParents, bool showParentPost)
        {
            ViewState["PostID"] = post.PostID;
            txtUserName.Text = post.PostUserName;
            txtUserEmail.Text = post.PostUserEmail;
            txtSubject.Text = post.PostSubject;
            txtMessage.Text = post.PostText;
            if (refreshParents)
            {
                if (post.ParentPostID > 0)
                {
                    ParentForumPost = new ForumPost(post.ParentPostID, new Kentico.CMS.DataEngine.GeneralConnection(Functions.GetConnectionString()));
                }
                else
                {
                    ParentForumPost = null;
                }
                CurrentForum = new Forum(post.PostForumID, new Kentico.CMS.DataEngine.GeneralConnection(Functions.GetConnectionString()));
            }
            
            panParentPost.Visible = showParentPost;
        }

        /// <summary>
        /// Loads the post without refreshing its parent or forum, and hides the parent panel.
        /// </summary>
        public void LoadForumPostData(ForumPost post)
        {
            LoadForumPostData(post, false);
        }

        public void LoadForumPostData(ForumPost post, bool refreshParents)
        {
            LoadForumPostData(post, refreshParents, false);
        }


        private void SetFormValues()
        {
            // Only signed-in users get their name prefilled, and only when the name box is empty,
            // so posted or loaded values are kept.
            if (Context.User.Identity.IsAuthenticated)
            {
                if (txtUserName.Text + "" == "")
                {
                    txtUserName.Text = Context.User.Identity.Name;
                }
                // The email is looked up by whatever name is in the box, and only when the email
                // field is shown and empty.
                if (this.txtUserEmail.Visible && txtUserEmail.Text + "" == "")
                {
                    Kentico.CMS.DataEngine.GeneralConnection cn = new Kentico.CMS.DataEngine.GeneralConnection(Functions.GetConnectionString());
                    object[,] parameters = new object[1, 3];
                    System.Data.DataTable dt = null;
                    parameters[0, 0] = "@UserName";
                    parameters[0, 1] = txtUserName.Text;
                    dt = cn.ExecuteQuery("CMS.User.SelectByUserName", parameters).Tables[0];
                    // A user name with no matching row leaves the email empty.
                    if (dt.Rows.Count > 0)
                    {
                        txtUserEmail.Text = Convert.ToString(dt.Rows[0]["Email"]);
                    }
                }
            }
            // On postback, mParentForumPost starts as null again, so the parent is reloaded from
            // the stored ID. Otherwise the panel is refreshed from the post already set, or hidden
            // when there is none.
            if (ParentForumPost == null && ParentPostID > 0)
            {
                ParentForumPost = new ForumPost(ParentPostID);
            }
            else
            {
                ProcessParentForumPost();
            }
        }

        private void ReloadPage(string info, string err)
        {
            string url = null;
            // Example: forum 7 with info "Saved" gives "?forumid=7&forumpostsinfomsg=Saved".
            // Messages are URL-encoded, and an empty message adds no parameter.
            url = Functions.GetRawPath() + "?forumid=" + ForumID.ToString();
            if (info + "" != "")
            {
                url += "&forumpostsinfomsg=" + HttpUtility.UrlEncode(info);
            }
            if (err + "" != "")
            {
                url += "&forumpostserrormsg=" + HttpUtility.UrlEncode(err);
            }
            HttpContext.Current.Response.Redirect(url);
        }

        private void ProcessForum()
        {
            // These view state entries let ForumID and ForumModerated answer on later postbacks
            // without the forum object.
            this.ViewState["ForumID"] = mForum.ForumID;
            this.ViewState["ForumModerated"] = mForum.ForumModerated;
            // When a parent is set, its path takes precedence, so the forum-based path is computed
            // only for top-level posts.
            if (mParentForumPost == null)
            {
                SetParentPathID();
            }

            // When editing, the email field is always shown; for a new post, only if the forum
            // requires an email.
            if (PostID > 0)
            {
                lblUserEmail.Visible = true;
                txtUserEmail.Visible = true;
            }
            else
            {
                lblUserEmail.Visible = mForum.ForumRequireEmail;
                txtUserEmail.Visible = mForum.ForumRequireEmail;
            }
            hypAuthorEmail.Visible = mForum.ForumDisplayEmails;
        }

        private void ProcessParentForumPost()
        {
            if (mParentForumPost == null)
            {
                panParentPost.Visible = false;
            }
            else
            {
                panParentPost.Visible = true;

                // Storing the parent's ID lets SetFormValues reload the parent on postbacks.
                this.ViewState["ParentPostID"] = mParentForumPost.PostID;
                lblParentAuthorValue.Text = HttpUtility.HtmlEncode(mParentForumPost.PostUserName);
                lblParentSubjectValue.Text = HttpUtility.HtmlEncode(mParentForumPost.PostSubject);
                lblParentTextValue.Text = HttpUtility.HtmlEncode(mParentForumPost.PostText);
                lblParentTimeValue.Text = mParentForumPost.PostTime.ToString();
                hypAuthorEmail.Text = HttpUtility.HtmlEncode(mParentForumPost.PostUserEmail);
                hypAuthorEmail.NavigateUrl = "mailto:" + mParentForumPost.PostUserEmail;
                // Prefills a reply subject only when the box is empty. TrimStart removes any
                // leading run of the characters R, e, colon and space, so "Re: Re: Hello" becomes
                // "Re: Hello".
                if (txtSubject.Text + "" == "")
                {
                    txtSubject.Text = "Re: " + mParentForumPost.PostSubject.TrimStart("Re: ".ToCharArray());
                }
                SetParentPathID();
            }
        }

        /// <summary>
        /// Without a parent, the path is "/" + group ID + "/" + forum ID, for example "/3/7". With
        /// a parent, it is the parent's path plus the parent's ID, so path "/3/7" and post 12 give
        /// "/3/7/12".
        /// </summary>
        private void SetParentPathID()
        {
            string s = null;
            if (mParentForumPost == null)
            {
                s = "/" + mForum.ForumGroupID.ToString() + "/" + mForum.ForumID.ToString();
            }
            else
            {
                s = mParentForumPost.PostIDPath + "/" + mParentForumPost.PostID.ToString();
            }
            ViewState["ParentIDPath"] = s;
        }

        /// <summary>
        /// Sets the label and button texts on every load, including postbacks.
        /// </summary>
        private void LoadResources()
        {
            btnOK.Text = ResMan.GetString("ForumPost.OK");
            btnCancel.Text = ResMan.GetString("ForumPost.Cancel");
            lblUserName.Text = ResMan.GetString("ForumPost.TitleForumPostUserName");
            lblUserEmail.Text = ResMan.GetString("ForumPost.TitleForumPostUserEmail");
            lblSubject.Text = ResMan.GetString("ForumPost.TitleForumPostSubject");
            lblMessage.Text = ResMan.GetString("ForumPost.TitleForumPostMessage");
            lblParentTimeTitle.Text = ResMan.GetString("ForumPosts.TitleForumPostTime");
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
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
        }
    }
}
