/*
 * Lists the newsletters stored under one document of the content tree. Page_Load finds the
 * document from the "idpath" query value and, when multilingual support is on and a culture is
 * given, switches to that culture's version. It then checks read access and binds the grid, with
 * sorting enabled, to the cms.newslettercontainer.selectnewsletters query for the resolved ID
 * path.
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
	public class NewsletterContainerView : System.Web.UI.Page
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
        // otherwise idPath is replaced with that version's path, so the permission check and the
        // query below use it.
        if (Functions.UseMultilingualSupport() & (culture != ""))
        {
            String aliasPath = Convert.ToString(node.GetValue("AliasPath"), null);
            // The alias path is rebuilt as "/" + culture + the path returned by
            // RemoveCultureFromAliasPath and looked up by alias.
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
            Functions.RedirectToAccessDenied(idPath, "Read (NewsletterContainerView.aspx)");
            return;
        }

        // Set the captions of grid columns
        this.QueryDataGrid1.Columns[0].HeaderText = ResMan.GetString("NewsletterContainerView.HeaderNewsletterName");
        this.QueryDataGrid1.Columns[1].HeaderText = ResMan.GetString("NewsletterContainerView.HeaderIssuesCount");
        this.QueryDataGrid1.Columns[2].HeaderText = ResMan.GetString("NewsletterContainerView.HeaderSubscriptionsCount");

        // Prepare the parameters
        GeneralConnection cn = new GeneralConnection(Functions.GetConnectionString());
        string[, ] pars = new string[1, 3];
        DataSet ds = null;
        pars[0, 0] = "@IDPath";
        pars[0, 1] = idPath;        
        // The resolved ID path goes in as @IDPath; the third column of pars is left null.
        ds = cn.ExecuteQuery("cms.newslettercontainer.selectnewsletters", pars);

        this.QueryDataGrid1.DataSource = ds;
        this.QueryDataGrid1.ProcessSorting = true;
    }

    #endregion
   
  }
}
