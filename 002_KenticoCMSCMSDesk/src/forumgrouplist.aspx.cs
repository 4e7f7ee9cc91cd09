using System;
using System.Data;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;

using Kentico.CMS.DataEngine;
using Kentico.CMS.Forums;

namespace Kentico.CMS.CMSDesk
{
    /// <summary>
    /// Listing page whose header resource key depends on whether any forum or group selector is
    /// present in the query.
    /// </summary>
    public class ForumGroupList : Page  
    {
        #region "Variables"

        private int mViewNumber = 0;
        private bool mCanCreateForumGroup = false;
        private bool mHideAllForms = false;
        /// <summary>
        /// These hold resource keys, not localized text; LoadResources turns the header key into
        /// text.
        /// </summary>
        protected string titleForumGroupListHeader;
        protected string titleForumGroupListMainButton;

        #endregion

        #region "Controls"
        protected System.Web.UI.WebControls.Label lblHeader;
        #endregion

        #region "Lifecycle management"
        // A different title for the page, if it has to be shown it depending on the query
        #region "Web Form Designer generated code"
        private System.Object designerPlaceholderDeclaration;

        override protected void OnInit(EventArgs e) 
        { 
            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer. 
            // 
            InitializeComponent(); 
            base.OnInit(e); 
        } 
        /// <summary>
        ///		Required method for Designer support - do not modify 
        ///		the contents of this method with the code editor. 
        /// </summary>
        private void InitializeComponent() 
        {     
            this.Load += new System.EventHandler(this.Page_Load);
        }
        #endregion


        private void Page_Init(object sender, System.EventArgs e) 
        {  
            // 
            // CODEGEN: This call is required by the ASP.NET Web Form Designer. 
            // 
            InitializeComponent();
        }

        protected bool CanCreateForumGroup
        {
            get
            {
                return (this.mCanCreateForumGroup);
            }
        }

        private void Page_Load(object sender, System.EventArgs e)
        {
            // Runs on every request, but SetFormInitialState only acts on the first load.
            this.SetFormValues(this.ProcessRequestQuery());
            this.SetFormInitialState();

        }

        private void btnMainButton_Click(object sender, System.EventArgs e)
        {
            // The target URL is taken from the button's CommandArgument.
            this.Response.Redirect(((Button)(sender)).CommandArgument);
        }

        #endregion

        #region "Form & Resource management"

        /// <summary>
        /// Sets the title of the page (Mainly depends on the Query String)
        /// </summary>
        /// <param name="queryString">Query string(s) from the URL</param>
        private void SetFormValues(string queryString)
        {
            // Any non-empty selector picks the posts view (1); none gives the group list (0).
            if (queryString.Length > 0)
            {
                this.mViewNumber = 1;
            }
            else
            {
                this.mViewNumber = 0;
            }
        }

        /// <summary>
        /// Sets the initial load of the page (the first load when the page
        /// is not on postback).
        /// </summary>
        private void SetFormInitialState()
        {
            if (!this.IsPostBack)
            {   switch (this.mViewNumber)
                {
                    case 1:
                        this.titleForumGroupListHeader = "ForumGroupList.HeaderForumPostsList";
                        break;
                    default:
                        // The main button title is set only for the group list view; in the posts
                        // view it stays null.
                        this.titleForumGroupListMainButton = "ForumGroupList.NewForumGroup";
                        this.titleForumGroupListHeader = "ForumGroupList.HeaderForumGroupList";
                        break;
                }
                this.LoadResources();
            }
        }
        #endregion

        #region "Others"
        // If it's a new query from the database, it will always be submitted from
        // the get method, therefore the querystring is enough for request checking.

        private string ProcessRequestQuery()
        {
            // Checks the query string and returns it
            string idSelector = Functions.RequestQueryString("forumid") + Functions.RequestQueryString("forumcodename") + Functions.RequestQueryString("forumgroupid") + Functions.RequestQueryString("forumgroupcodename");
            return idSelector;
        }

        private void LoadResources()
        {
            this.lblHeader.Text = ResMan.GetString(this.titleForumGroupListHeader);
        }
        #endregion	
    }
}
