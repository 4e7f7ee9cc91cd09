/*
 * Switches a forum management area between a forum group list and a forum post list, depending on
 * the query string, and offers a button for creating a forum group. On load, ProcessRequestQuery
 * joins four identifier parameters. SetFormValues turns their presence into a view number.
 * SetFormInitialState then shows the matching placeholder and header key on the first request. The
 * create button appears only in the group list view and only when ForumWebFunctions.CanCreate
 * allows it; clicking it redirects to the forum group edit page.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;


namespace Kentico.CMS.CMSDesk
{
    public class ForumGroupListControl : System.Web.UI.UserControl
    {
        protected System.Web.UI.WebControls.PlaceHolder plForumPostList;
        protected System.Web.UI.WebControls.PlaceHolder plGroupList;
        protected System.Web.UI.WebControls.Button btnMainButton;

        protected void Page_Init(object sender, EventArgs e)
        {
            InitializeComponent();
        }


        #region "Variables"

        /// <summary>
        /// 0 selects the group list and 1 the forum post list; SetFormValues sets it on every load.
        /// </summary>
        private int mViewNumber = 0;

        /// <summary>
        /// Stays false unless LoadPermisions runs, which happens only for the group list view on a
        /// first request.
        /// </summary>
        private bool mCanCreateForumGroup = false;

        protected string titleForumGroupListHeader;
        protected string titleForumGroupListMainButton;

        #endregion


        #region "Properties"

        protected bool CanCreateForumGroup
        {
            get
            {
                return mCanCreateForumGroup;
            }
        }

        #endregion


        #region "Events"

       /// <summary>
        /// Page load event.
        /// </summary>
        protected void Page_Load(object sender, EventArgs e)
        {
            // The view number must be set before SetFormInitialState reads it.
            SetFormValues(ProcessRequestQuery());
            SetFormInitialState();
        }

        /// <summary>
        /// Clicked new forum group button event.
        /// </summary>
        protected void btnMainButton_Click(object sender, System.EventArgs e)
        {
            System.Web.HttpContext.Current.Response.Redirect(Functions.GetCMSDeskPath() + "/Tools/Forums/ForumGroupEdit.aspx");
        }

        #endregion


        #region "Methods"

        /// <summary>
        /// Sets values to the form.
        /// </summary>
        private void SetFormValues(string queryString)
        {
            // Any non-empty result selects the post list, for example "12" from forumid=12 with
            // the other three parameters absent.
            if (queryString.Length > 0)
            {
                mViewNumber = 1;
            }
            else
            {
                mViewNumber = 0;
            }

        }

        /// <summary>
        /// Sets form initial state.
        /// </summary>
        private void SetFormInitialState()
        {
            // Placeholder visibility and the button text are chosen only on the first request; on
            // postback the controls keep what view state restored.
            if (!Page.IsPostBack)
            {
                switch (mViewNumber)
                {
                    case 1:
                        plForumPostList.Visible = true;
                        plGroupList.Visible = false;
                        btnMainButton.Visible = false;

                        titleForumGroupListHeader = "ForumGroupList.HeaderForumPostsList";
                        break;
                    default:
                        LoadPermisions();
                        plForumPostList.Visible = false;
                        plGroupList.Visible = true;
                        // The button appears only when the create permission was granted.
                        btnMainButton.Visible = CanCreateForumGroup;
                        titleForumGroupListMainButton = "ForumGroupList.NewForumGroup";

                        titleForumGroupListHeader = "ForumGroupList.HeaderForumGroupList";
                        break;
                }
                btnMainButton.Text = ResMan.GetString(titleForumGroupListMainButton);
            }
            else
            {
                // A browser posts a submit button's name and value only when that button was
                // clicked. A non-empty value here therefore means the create button caused the
                // postback, and both lists are hidden before its click handler redirects.
                string defValue = Request.Form[btnMainButton.UniqueID];
                if ((defValue != null) && (defValue + "" != ""))
                {
                    plForumPostList.Visible = false;
                    plGroupList.Visible = false;
                }
            }
        }

        private void LoadPermisions()
        {
            mCanCreateForumGroup = ForumWebFunctions.CanCreate();
        }

        private string ProcessRequestQuery()
        {
            // C# concatenation treats null as empty, so the result is empty only when all four
            // values are null or empty.
            string queryString = Functions.RequestQueryString("forumid") + Functions.RequestQueryString("forumcodename") + Functions.RequestQueryString("forumgroupid") + Functions.RequestQueryString("forumgroupcodename");
            return queryString;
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
        private void InitializeComponent()
        {
            this.Load += new System.EventHandler(this.Page_Load);
            this.btnMainButton.Click += new System.EventHandler(this.btnMainButton_Click);
        }
    }
}
