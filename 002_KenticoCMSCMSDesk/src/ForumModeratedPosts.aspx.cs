/*
 * Lets a moderator approve or delete the posts listed in a data grid and saves all choices with
 * one click. Page_Load localizes the header, three column headers and the save button, and clears
 * the error label on every request. btnSave_Click walks the grid rows, reading each post ID from
 * the first cell, and runs an approve or delete query for each checked row. It then redirects to
 * the same page so the grid reloads. Any exception stops the loop and is shown in the error label.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;

using Kentico.CMS.Forums;
using Kentico.CMS.CMSControls;

namespace Kentico.CMS.CMSDesk
{
    public class ForumModeratedPosts : System.Web.UI.Page
    {
        protected System.Web.UI.WebControls.Label lblHeader;
        protected Kentico.CMS.CMSControls.QueryDataGrid DataGrid1;
        protected System.Web.UI.WebControls.Button btnSave;
        protected System.Web.UI.WebControls.Label lblError;

        #region "Events"

        /// <summary>
        /// Page load event
        /// </summary>
        private void Page_Load(object sender, System.EventArgs e)
        {
            lblHeader.Text = ResMan.GetString("ForumModeratedPost.Header");
            // Column 0 is not relabelled; it holds the post ID that btnSave_Click reads.
            DataGrid1.Columns[1].HeaderText = ResMan.GetString("ForumsModeratedPosts.ColumnApprove.Header");
            DataGrid1.Columns[2].HeaderText = ResMan.GetString("ForumsModeratedPosts.ColumnDelete.Header");
            DataGrid1.Columns[3].HeaderText = ResMan.GetString("ForumsModeratedPosts.ColumnPost.Header");
            btnSave.Text = ResMan.GetString("ForumModeratedPost.SaveButton");
            lblError.Text = "";
            lblError.Visible = false;
        }

        private void btnSave_Click(object sender, System.EventArgs e)
        {
            try
            {
                foreach (DataGridItem dgi in DataGrid1.Items)
                {
                    CheckBox chkApprove = (CheckBox)dgi.FindControl("chkApprove");
                    CheckBox chkDelete = (CheckBox)dgi.FindControl("chkDelete");
                    Kentico.CMS.DataEngine.GeneralConnection gc = new Kentico.CMS.DataEngine.GeneralConnection ();
                    object[,] parameters = new object[1,3];
                    TreeEngine.TreeProvider tree = Functions.GetTreeProvider();
                    // Approve wins when both boxes in a row are checked; the delete branch runs
                    // only when approve is unchecked.
                    if (chkApprove != null && chkApprove.Checked)
                    {
                        parameters[0, 0] = "@userID";
                        // The approving user is the current tree provider's user.
                        parameters[0, 1] = tree.UserID;
                        // The ID is converted to an integer before it goes into the where
                        // condition, so a non-numeric cell throws and ends the save.
                        gc.ExecuteQuery("cmsforums.forumpost.approvebyid", parameters, "PostID = " + Convert.ToInt32(dgi.Cells[0].Text).ToString());
                    }
                    else if (chkDelete != null && chkDelete.Checked)
                    {
                        // The post is read before deletion to learn its forum, because that
                        // forum's statistics are updated after the post is gone.
                        ForumPost fp = new ForumPost(Convert.ToInt32(dgi.Cells[0].Text), Functions.GetTreeProvider().Connection);
                        int fID = ((int)fp.GetValue("PostForumID"));
                        parameters[0, 0] = "@ID";
                        parameters[0, 1] = dgi.Cells[0].Text;
                        gc.ExecuteQuery("cmsforums.forumpost.delete", parameters);
                        Forum.UpdateStats(fID);
                    }
                }
                // Reached only when every row succeeded; changes made for earlier rows are not
                // undone here if a later row fails.
                this.Page.Response.Redirect("ForumModeratedPosts.aspx");
            }
            catch (Exception ex)
            {
                // Appends to the label that Page_Load cleared earlier in the same request.
                lblError.Text += ex.Message;
                lblError.Visible = true;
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
            this.btnSave.Click += new System.EventHandler(this.btnSave_Click);
        }

    }
}
