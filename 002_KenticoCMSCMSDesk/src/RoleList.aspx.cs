/*
 * Lists all roles in a grid and deletes one when its delete command is raised. Page_Load checks
 * Read permission, sets the hints, column headings, confirmation text and header, and gives the
 * grid its connection and the role list query on every request. DeleteItem checks Delete
 * permission, deletes the role with the clicked ID if it exists, and logs its display name. It
 * then redirects to the same URL so the grid reloads. Each data row's delete button gets a
 * confirmation script and the delete hint as its title.
 */
using System;
using System.Data;
using Kentico.CMS.DataEngine;

namespace Kentico.CMS.CMSDesk
{
  public class RoleList : System.Web.UI.Page
  {
    /// <summary>
    /// Filled in Page_Load. Because these fields are protected, the page markup can bind to them.
    /// </summary>
    protected string editHint = null;
    protected string deleteHint = null;
    protected string usersHint = null;

    protected Kentico.CMS.CMSControls.QueryDataGrid QueryDataGrid1;
    protected System.Web.UI.WebControls.Literal ltlConfirmScript;
    protected System.Web.UI.WebControls.Label lblHeader;
    private System.Object designerPlaceholderDeclaration;

    #region "Web Form Designer generated code"

    [System.Diagnostics.DebuggerStepThrough()]
    private void InitializeComponent()
    {
      this.Load += new System.EventHandler(this.Page_Load);
      this.QueryDataGrid1.ItemDataBound += new System.Web.UI.WebControls.DataGridItemEventHandler(this.dtg_ItemDataBound);
    }

    protected override void OnInit(System.EventArgs e)
    {
      InitializeComponent();
      base.OnInit(e);
    }

    #endregion

    #region "Event handling"

    private void Page_Init(object sender, System.EventArgs e)
    {
      InitializeComponent();
    }

    private void Page_Load(object sender, System.EventArgs e)
    {
      // Check read permissions
      if (!Functions.IsAuthorizedPerResource("CMS.Administration", "Read"))
      {
        Functions.RedirectToAccessDenied("CMS.Administration", "Read");
        return;
      }
      editHint = ResMan.GetString("RoleList.EditHint");
      deleteHint = ResMan.GetString("RoleList.DeleteHint");
      usersHint = ResMan.GetString("RoleList.UsersHint");

      QueryDataGrid1.Columns[0].HeaderText = ResMan.GetString("RoleList.Action");
      QueryDataGrid1.Columns[1].HeaderText = ResMan.GetString("RoleList.RoleDisplayName");
      QueryDataGrid1.Columns[2].HeaderText = ResMan.GetString("RoleList.RoleName");

      // A hidden input with id confirmationText carries the localized confirmation text to
      // client-side script.
      ltlConfirmScript.Text = "<input type=\"hidden\" id=\"confirmationText\" value=\"" + ResMan.GetString("RoleList.ConfirmDelete") + "\">";

      lblHeader.Text = ResMan.GetString("RoleList.Header");

      // Runs on every request, postbacks included, so the grid has its connection and query
      // whenever it binds.
      DisplayRoles();
    }


    public void DeleteItem(object sender, System.Web.UI.WebControls.DataGridCommandEventArgs e)
    {
      // Check delete permissions
      if (!Functions.IsAuthorizedPerResource("CMS.Administration", "Delete"))
      {
        Functions.RedirectToAccessDenied("CMS.Administration", "Delete");
        return;
      }

      // Delete the role
      int itemID = int.Parse(Convert.ToString(e.CommandArgument));
      GeneralConnection gc = new GeneralConnection();

      // Gets connection string
      gc.ConnectionString = Functions.GetConnectionString();

      DataClass role = new DataClass("cms.role", itemID, gc);
      string name = null;
      // Delete the role, if it exists
      if (!role.IsEmpty())
      {
        // The display name is read before Delete so that the log entry can still name the role.
        name = System.Convert.ToString(role.GetValue("roledisplayname"));
        role.Delete();
        Functions.LogEvent("I", "CMS-Administration", "DELETEROLE", 0, "", name);
      }

      // Refresh list
      Response.Redirect(this.Page.Request.Url.ToString());
    }

    #endregion

    #region "Other methods"

    private void DisplayRoles()
    {
      GeneralConnection gc = new GeneralConnection();

      // Gets connection string
      gc.ConnectionString = Functions.GetConnectionString();
      QueryDataGrid1.GeneralConnection = gc;
      // No WHERE condition is set, so the grid lists every row that the query returns.
      QueryDataGrid1.QueryName = "CMS.Role.SelectList";
    }

    #endregion

    #region "DataGrid events"

    private void dtg_ItemDataBound(object sender, System.Web.UI.WebControls.DataGridItemEventArgs e)
    {
      // add onclick event to 'Delete' button - asking for confirmation
      System.Web.UI.WebControls.ImageButton deleteButton = null;

      // Only data rows have the delete button; header, footer and pager rows are skipped.
      if ((e.Item.ItemType == System.Web.UI.WebControls.ListItemType.Item) | (e.Item.ItemType == System.Web.UI.WebControls.ListItemType.AlternatingItem))
      {
        deleteButton = (System.Web.UI.WebControls.ImageButton)e.Item.Cells[0].FindControl("btnDelete");
        // Returning ConfirmDelete's result lets the browser cancel the delete postback when the
        // user declines.
        deleteButton.Attributes.Add("OnClick", "return ConfirmDelete();");
        deleteButton.Attributes.Add("title", deleteHint);
      }
    }
    #endregion
  }
}
