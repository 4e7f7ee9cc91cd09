/*
 * Lists the users in the role given by the "id" query parameter and lets an administrator remove
 * them. Page_Load checks Read permission, parses RoleID and sets the grid headings and captions.
 * It writes an Add user button that passes the role ID to a client-side AddUser call, and points
 * the grid at the role's user query on every request. On the first load it puts the role's display
 * name into the description label. DeleteItem checks Modify permission, removes one user from the
 * role, logs the user and role names, and redirects to the same URL so the grid reloads.
 */
using System;
using System.Data;
using Kentico.CMS.DataEngine;

namespace Kentico.CMS.CMSDesk
{
  public class EditRoleUsers : System.Web.UI.Page
  {
    protected int RoleID = 0;
    /// <summary>
    /// Set in Page_Load so that dtg_ItemDataBound can use it as the title of each row's delete
    /// button when the grid binds.
    /// </summary>
    protected string deleteHint = null;

    protected System.Web.UI.WebControls.Label lblUsersHeader;
    protected System.Web.UI.WebControls.Literal ltlButtonAddUser;
    protected System.Web.UI.WebControls.ImageButton btnDelete;
    protected System.Web.UI.WebControls.Literal ltlConfirmScript;
    protected System.Web.UI.WebControls.Label lblHeader;
    protected Kentico.CMS.CMSControls.QueryDataGrid Querydatagrid1;
    protected System.Web.UI.WebControls.Button btnOK;
    protected System.Web.UI.WebControls.Literal ltlScript;
    private System.Object designerPlaceholderDeclaration;

    #region "Web Form Designer generated code"

    [System.Diagnostics.DebuggerStepThrough()]
    private void InitializeComponent()
    {
      this.Load += new System.EventHandler(this.Page_Load);
      this.Querydatagrid1.ItemDataBound += new System.Web.UI.WebControls.DataGridItemEventHandler(this.dtg_ItemDataBound);
      this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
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
      // A missing or non-numeric id makes int.Parse throw, because "" is appended before parsing.
      RoleID = int.Parse(Request.QueryString["id"] + "");

      lblHeader.Text = ResMan.GetString("EditRoleUsers.Header");

      Querydatagrid1.Columns[0].HeaderText = ResMan.GetString("EditRoleUsers.Delete");
      Querydatagrid1.Columns[1].HeaderText = ResMan.GetString("EditRoleUsers.Username");
      Querydatagrid1.Columns[2].HeaderText = ResMan.GetString("EditRoleUsers.Fullname");
      Querydatagrid1.Columns[3].HeaderText = ResMan.GetString("EditRoleUsers.Email");

      btnOK.Text = ResMan.GetString("EditRoleUsers.OK");

      deleteHint = ResMan.GetString("EditRoleUsers.DeleteHint");

      // The role ID is written into the onclick call, so the client-side AddUser receives the role
      // whose users are listed here.
      ltlButtonAddUser.Text = "<input type=\"button\" value=\"" + ResMan.GetString("EditRoleUsers.AddUser") + "\" class=\"FormButton\" onclick=\"javascript:AddUser('" + RoleID + "');\">";

      // A hidden input with id confirmationText carries the localized confirmation text to
      // client-side script.
      ltlConfirmScript.Text = "<input type=\"hidden\" id=\"confirmationText\" value=\"" + ResMan.GetString("EditRoleUsers.ConfirmDelete") + "\">";

      // BINDING DATA FROM DATABASE
      DisplayUsers();

      // The description is built only on the first load and is not recomputed on postbacks.
      if (!Page.IsPostBack)
      {
        DataClass role = new DataClass("cms.role", RoleID, Functions.GetTreeProvider().Connection);
        string rolenamedisplayname = "";
        if (!role.IsEmpty())
        {
          // The display name is HTML-encoded and then wrapped in bold tags. If the role is not
          // found, the placeholder is replaced by an empty string.
          rolenamedisplayname = "<b>" + Server.HtmlEncode(System.Convert.ToString(role.GetValue("RoleDisplayName"))) + "</b>";
        }

        // Start 1 and count -1 replace every occurrence, with a case-sensitive binary compare. For
        // example, "Users of {%rolename%}" becomes "Users of <b>Editors</b>".
        lblUsersHeader.Text = Microsoft.VisualBasic.Strings.Replace(ResMan.GetString("EditRoleUsers.Description"), "{%rolename%}", rolenamedisplayname, 1, -1, Microsoft.VisualBasic.CompareMethod.Binary);
      }
    }

    /// <summary>
    /// CommandArgument holds the user ID from the clicked row. The role comes from RoleID, which
    /// Page_Load parsed from the URL.
    /// </summary>
    public void DeleteItem(object sender, System.Web.UI.WebControls.DataGridCommandEventArgs e)
    {
      // Check modify permissions
      if (!Functions.IsAuthorizedPerResource("CMS.Administration", "Modify"))
      {
        Functions.RedirectToAccessDenied("CMS.Administration", "Modify");
        return;
      }

      // Remove user from the role
      int itemID = int.Parse(Convert.ToString(e.CommandArgument));
      GeneralConnection gc = new GeneralConnection();

      // Row 0 carries @RoleID and row 1 @UserID, both as strings. Column 0 is the name and column
      // 1 the value.
      string[,] param = new string[2, 3];

      param[0, 0] = "@RoleID";
      param[0, 1] = RoleID.ToString();
      param[1, 0] = "@UserID";
      param[1, 1] = itemID.ToString();

      // Gets connection string
      gc.ConnectionString = Functions.GetConnectionString();
      gc.ExecuteQuery("CMS.User.RemoveFromRole", param);

      // Log event
      string username = "";
      // The user and the role are looked up after the removal, only to build the "user,role" log
      // text. A missing record leaves that name empty.
      DataClass user = new DataClass("cms.user", itemID, gc);
      if (!user.IsEmpty())
      {
        username = System.Convert.ToString(user.GetValue("username"));
      }

      string rolename = "";
      DataClass role = new DataClass("cms.role", RoleID, gc);
      if (!role.IsEmpty())
      {
        rolename = System.Convert.ToString(role.GetValue("rolename"));
      }

      Functions.LogEvent("I", "CMS-Administration", "REMOVEUSERFROMROLE", 0, "", username + "," + rolename);

      // Refresh list
      Response.Redirect(this.Page.Request.Url.ToString());
    }

    #endregion

    #region "Other methods"

    private void DisplayUsers()
    {
      GeneralConnection gc = new GeneralConnection();

      // Gets connection string
      gc.ConnectionString = Functions.GetConnectionString();
      Querydatagrid1.GeneralConnection = gc;
      Querydatagrid1.QueryName = "CMS.Role.GetUsers";
      // Gives the grid a connection, the query name and a WHERE fragment that limits rows to this
      // role's ID.
      Querydatagrid1.WhereCondition = " RoleID = '" + RoleID + "' ";
    }

    #endregion

    #region "DataGrid events"

    private void dtg_ItemDataBound(object sender, System.Web.UI.WebControls.DataGridItemEventArgs e)
    {
      // add onclick event to 'Remove' button - asking for confirmation
      System.Web.UI.WebControls.ImageButton deleteButton = null;

      // Only data rows contain a delete button. Header, footer and pager rows are skipped, so
      // FindControl is never called on them.
      if ((e.Item.ItemType == System.Web.UI.WebControls.ListItemType.Item) | (e.Item.ItemType == System.Web.UI.WebControls.ListItemType.AlternatingItem))
      {
        deleteButton = (System.Web.UI.WebControls.ImageButton)e.Item.Cells[0].FindControl("btnDelete");
        // Returning ConfirmDelete's result lets the browser cancel the postback when the user
        // declines the prompt.
        deleteButton.Attributes.Add("OnClick", "return ConfirmDelete();");
        deleteButton.Attributes.Add("title", deleteHint);
      }
    }

    #endregion

    #region "Button event handling"

    private void btnOK_Click(object sender, System.EventArgs e)
    {
      GoBack();
    }

    private void btnCancel_Click(object sender, System.EventArgs e)
    {
      GoBack();
    }

    /// <summary>
    /// Writes script calling the client-side GoBack function. btnOK_Click and btnCancel_Click both
    /// share it.
    /// </summary>
    private void GoBack()
    {
      ltlScript.Text = "<script language=\"javascript\">";
      ltlScript.Text += " GoBack(); ";
      ltlScript.Text += "</script>";
    }

    #endregion
  }
}
