/*
 * Shows a grid of deleted documents and permanently destroys them, either one at a time or all at
 * once. Page_Load sets the captions, hints and column headings, and shows an error when the URL
 * carries displayerror=true. A document may be destroyed if the user has Destroy permission on the
 * content module, on the document's class, or on its ACL. When allowed, its friendly URL is
 * deleted, its attachment is deleted if it is a cms.file document, and its version history is
 * destroyed. Emptying the bin skips documents the user may not destroy, then redirects back,
 * adding displayerror=true if any were skipped.
 */
using System;
using System.Data;

using Kentico.CMS.TreeEngine;

namespace Kentico.CMS.CMSDesk
{
  public class RecycleBin : System.Web.UI.Page
  {
    protected string  restoreHint = null;
    /// <summary>
    /// Set in Page_Load, which runs before the grid binds, so QueryDataGrid1_DataBind can use it as
    /// each destroy button's title.
    /// </summary>
    protected string  destroyHint = null;

    protected System.Web.UI.WebControls.Label lblHeader;
    protected Kentico.CMS.CMSControls.QueryDataGrid QueryDataGrid1;
    protected System.Web.UI.WebControls.Label lblError;
    protected System.Web.UI.WebControls.Button btnEmptyRecBin;
    protected System.Web.UI.WebControls.Literal ltlConfirmScript;
    private System.Object designerPlaceholderDeclaration;

    #region "Web Form Designer generated code"

    [System.Diagnostics.DebuggerStepThrough()]
    private void InitializeComponent()
    {
      this.Load += new System.EventHandler(this.Page_Load);
      this.QueryDataGrid1.ItemDataBound += new System.Web.UI.WebControls.DataGridItemEventHandler(this.QueryDataGrid1_DataBind);
      this.QueryDataGrid1.DeleteCommand += new System.Web.UI.WebControls.DataGridCommandEventHandler(this.DeleteItem);
      this.btnEmptyRecBin.Click += new System.EventHandler(this.btnEmptyRecBin_Click);
    }

    protected override void OnInit(System.EventArgs e)
    {
      InitializeComponent();
      base.OnInit(e);
    }

    #endregion

    #region "Private methods"

    #region "Event handlers"

    private void Page_Init(object sender, System.EventArgs e)
    {
      InitializeComponent();
    }

    private void Page_Load(object sender, System.EventArgs e)
    {
      destroyHint = ResMan.GetString("RecycleBin.DestroyHint");
      lblHeader.Text = ResMan.GetString("RecycleBin.Header");
      restoreHint = ResMan.GetString("RecycleBin.RestoreHint");

      ltlConfirmScript.Text = "<input type=\"hidden\" id=\"confirmationText\" value=\"" + ResMan.GetString("RecycleBin.ConfirmDestroy") + "\">";
      btnEmptyRecBin.Text = ResMan.GetString("RecycleBin.EmptyRecycleBin");
      lblError.Text = "";
      // Appending "" turns a missing parameter into an empty string, so only the exact value
      // "true" shows the error.
      if ((Request.QueryString["displayerror"] + "") == "true")
      {
        lblError.Text = ResMan.GetString("ListMyRecycleBin.ErrorSomeNotDestroyed");
      }
      // Single quotes in the localized text become \' because the text sits inside a single-quoted
      // JavaScript string. If confirm returns false, the click is cancelled.
      btnEmptyRecBin.Attributes.Add("onclick", "return confirm('" + ResMan.GetString("RecycleBin.ConfirmEmptyRecBin").Replace("'", "\\'") + "');");

      QueryDataGrid1.Columns[0].HeaderText = ResMan.GetString("RecycleBin.Restore");
      QueryDataGrid1.Columns[1].HeaderText = ResMan.GetString("RecycleBin.NodeNamePath");
      QueryDataGrid1.Columns[2].HeaderText = ResMan.GetString("RecycleBin.DeletedBy");
      QueryDataGrid1.Columns[3].HeaderText = ResMan.GetString("RecycleBin.Deleted");
    }

    private void QueryDataGrid1_DataBind(object sender, System.Web.UI.WebControls.DataGridItemEventArgs e)
    {
      // add onclick event to 'Destory' button - asking for confirmation
      System.Web.UI.WebControls.ImageButton deleteButton = null;
      // Only data rows carry the destroy button, so header, footer and pager rows are skipped.
      if ((e.Item.ItemType == System.Web.UI.WebControls.ListItemType.Item) | (e.Item.ItemType == System.Web.UI.WebControls.ListItemType.AlternatingItem))
      {
        deleteButton = (System.Web.UI.WebControls.ImageButton)e.Item.Cells[0].FindControl("btnDelete");
        deleteButton.Attributes.Add("OnClick", "return ConfirmDestroy();");
        deleteButton.Attributes.Add("title", destroyHint);
      }
    }

    private void btnEmptyRecBin_Click(object sender, System.EventArgs e)
    {
      // Destroy all documents the user is allowed to destroy
      bool isAutorized = true;

      TreeProvider tree = new TreeProvider();
      VersionManager vManager = new VersionManager(tree);
      TreeNode node = null;

      // The module-wide right is checked once, before the loop. The class and ACL rights are
      // checked for each document.
      bool developer = Functions.IsAuthorizedPerResource("CMS.Content", "Destroy");
      DataSet ds = tree.Connection.ExecuteQuery("cms.root.selectrecyclebin", null, "", "1");
      foreach (DataRow dr in ds.Tables[0].Rows)
      {
        // Loads the document from its version history record to read its path, ACL, class and file
        // data.
        node = vManager.GetVersion(Convert.ToInt32(dr["versionHistoryId"]));

        string idPath = Convert.ToString(node.GetValue("IDPath"));
        int aclid = Convert.ToInt32(node.GetValue("ACLID"));
        string className = node.ClassName;

        // Check 'Destroy' permission
        if (!developer & !Functions.IsAuthorizedPerClass(className, "Destroy") & !tree.SecurityProvider.IsAuthorizedPerACL(aclid, NodePermissionsEnum.Destroy, Functions.GetUserID()))
        {
          // Reached only when all three checks fail: module Destroy, class Destroy, and ACL
          // Destroy for the current user. Because the operator is &, the class and ACL checks run
          // even when developer is true.
          isAutorized = false;
        }
        else
        {
          string aliasPath = Convert.ToString(node.GetValue("AliasPath"));
          // The friendly URL and any attachment are found by the alias path read from the loaded
          // version.
          Functions.DeleteFriendlyURL(aliasPath);

          // Remove attachments
          if (node.ClassName.ToLower() == "cms.file")
          {
            Functions.DeleteAttachment(Convert.ToString(node.GetValue("AliasPath")), Convert.ToString(node.GetValue("FileName")));
          }
          // The node to destroy comes from the row's NodeID column, whereas DeleteItem reads
          // NodeID from the loaded node.
          vManager.DestroyNodeHistory(Convert.ToInt32(dr["NodeID"]));
        }
      }

      // Redirect to current page, with 'displayerror=true' if some documents were not destroyed
      if (!isAutorized)
      {
        // Reloads the page so the grid shows what remains. Page_Load turns displayerror=true into
        // the error label.
        Response.Redirect(this.Page.Request.Url.ToString() + "?displayerror=true");
      }
      else
      {
        Response.Redirect(this.Page.Request.Url.ToString());
      }
    }

    #endregion

    #endregion


    #region "Public methods"

    public void DeleteItem(object sender, System.Web.UI.WebControls.DataGridCommandEventArgs e)
    {
      // CommandArgument is the version history ID, which is passed straight to GetVersion.
      int currentID = int.Parse(Convert.ToString(e.CommandArgument));
      Kentico.CMS.TreeEngine.TreeNode node = null;

      Kentico.CMS.TreeEngine.TreeProvider tPR = Functions.GetTreeProvider();
      VersionManager vManager = new VersionManager(tPR);
      node = vManager.GetVersion(currentID);

      string idPath = Convert.ToString(node.GetValue("IDPath"));
      int aclid = Convert.ToInt32(node.GetValue("ACLID"));
      string className = node.ClassName;

      // Check 'Destroy' permission
      if (!Functions.IsAuthorizedPerResource("CMS.Content", "Destroy") & !Functions.IsAuthorizedPerClass(className, "Destroy") & !tPR.SecurityProvider.IsAuthorizedPerACL(aclid, NodePermissionsEnum.Destroy, Functions.GetUserID()))
      {
        // When refused, only the error text is set and there is no redirect, so the message shows
        // on the page being rendered.
        lblError.Text = ResMan.GetString("ListMyRecycleBing.ErrorNotAllowedToDestroy");
      }
      else
      {
        // Remove the document's friendly URL
        string aliasPath = Convert.ToString(node.GetValue("AliasPath"));
        Functions.DeleteFriendlyURL(aliasPath);

        // Remove attachments
        if (node.ClassName.ToLower() == "cms.file")
        {
          // Only cms.file documents have an attachment removed, matched by class name ignoring
          // case.
          Functions.DeleteAttachment(Convert.ToString(node.GetValue("AliasPath")), Convert.ToString(node.GetValue("FileName")));
        }

        // destroy all history versions
        vManager.DestroyNodeHistory(Convert.ToInt32(node.GetValue("NodeID")));

        // Redirect to current page
        Response.Redirect(this.Page.Request.Url.ToString());
      }
    }
    #endregion
  }
}
