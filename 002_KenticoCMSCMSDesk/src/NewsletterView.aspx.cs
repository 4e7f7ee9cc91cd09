/*
 * Lists the issues of one newsletter document with their sending results. Page_Load finds the
 * document from the "idpath" query value and, when multilingual support is on and a culture is
 * given, switches to that culture's version. After a read-access check it binds the grid, with
 * sorting enabled, to the cms.newsletter.selectissues query for that path. GetStatus is called per
 * row to render the last-result cell.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using Kentico.CMS.TreeEngine;
using Kentico.CMS.DataEngine;

namespace Kentico.CMS.CMSDesk
{
	public class NewsletterView : System.Web.UI.Page
	{
    #region "Controls"

    protected Kentico.CMS.CMSControls.QueryDataGrid QueryDataGrid1;

    #endregion

		#region "Web form designer generated code "
    
		[System.Diagnostics.DebuggerStepThrough()]
		private void InitializeComponent()
		{
			this.Load += new System.EventHandler(this.Page_Load);
		}
    object designerPlaceholderDeclaration;
		private void Page_Init(object sender, System.EventArgs e)
		{
			InitializeComponent();
		}

    protected override void OnInit(System.EventArgs e)
    {
      InitializeComponent();
      base.OnInit(e);
    }
		#endregion
    
		#region "Own event handlers"

    private void Page_Load(object sender, System.EventArgs e)
    {
        string idPath = "" + Request.QueryString["idpath"];
        string culture = "" + Request.QueryString["culture"];

        // Find and use appropriate culture version of the document
        TreeProvider tree = null;
        Kentico.CMS.TreeEngine.TreeNode node = null;
        tree = Functions.GetTreeProvider();
        node = tree.SelectSingleNode(idPath, TreePathTypeEnum.IDPath);
        // If the requested culture version does not exist, the user is sent to create it;
        // otherwise idPath becomes that version's path for the checks below.
        if (Functions.UseMultilingualSupport() & (culture != ""))
        {
            String aliasPath = Convert.ToString(node.GetValue("AliasPath"), null);
            node = tree.SelectSingleNode("/" + culture + Functions.RemoveCultureFromAliasPath(aliasPath), TreePathTypeEnum.AliasPath);
            if (node == null)
            {
                Response.Redirect("NewCultureVersion.aspx?idpath=" + idPath + "&aliaspath=" + aliasPath + "&culture=" + culture);
                return;
            }
            idPath = Convert.ToString(node.GetValue("idpath"), null);
        }

        // Check for permission to view the page
        if (!(Functions.IsAuthorizedPerResource("CMS.Newsletter", "Read") | Functions.IsAuthorizedPerNode(idPath, TreePathTypeEnum.IDPath, NodePermissionsEnum.Read)))
        {
            Functions.RedirectToAccessDenied(idPath, "Read (NewsletterView.aspx)");
            return;
        }

        // Set the captions of grid columns
        this.QueryDataGrid1.Columns[0].HeaderText = ResMan.GetString("NewsletterView.HeaderIssueSubject");
        this.QueryDataGrid1.Columns[1].HeaderText = ResMan.GetString("NewsletterView.HeaderSentEmails");
        this.QueryDataGrid1.Columns[2].HeaderText = ResMan.GetString("NewsletterView.HeaderUnsubscribed");
        this.QueryDataGrid1.Columns[3].HeaderText = ResMan.GetString("NewsletterView.HeaderLastResult");

        // Prepare the parameters
        GeneralConnection cn = new GeneralConnection(Functions.GetConnectionString());
        string[, ] pars = new string[1, 3];
        DataSet ds = null;
        pars[0, 0] = "@IDPath";
        pars[0, 1] = idPath;
        // The third column of pars stays null; only the name and the value of @IDPath are set.
        ds = cn.ExecuteQuery("cms.newsletter.selectissues", pars);

        this.QueryDataGrid1.DataSource = ds;
        this.QueryDataGrid1.ProcessSorting = true;
    }

    /// <summary>
    /// Returns null when nothing failed and the issue has no release time, the localized OK text
    /// when nothing failed and it was released, and otherwise a link opening IssueStatus.aspx for
    /// that issue in a new window; e.g. failedCount 3 and issueId 7 give a FAILED link to
    /// IssueStatus.aspx?issueid=7.
    /// </summary>
    protected string GetStatus(object issueId, object failedCount, object timeReleased)
    {
        if (Convert.ToInt32(failedCount) == 0)
        {
            if (timeReleased == System.DBNull.Value)
            {
                return null;
            }
            return ResMan.GetString("NewsletterView.StatusOK");
        }
        return "<a href=\"IssueStatus.aspx?issueid=" + Convert.ToString(issueId) + "\" target=\"_blank\" style=\"color:blue;text-decoration:underline\">FAILED</a>";
    }

    #endregion
  }
}
