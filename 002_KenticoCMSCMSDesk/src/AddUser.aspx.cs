/*
 * Lets an administrator search users and add the selected ones to the role given by the "roleid"
 * query parameter. Page_Load checks Read permission, parses that parameter into RoleID and sets
 * the localized captions on every request. A search fills the list box with users whose user name,
 * first, middle, last or full name, or email contains the typed text. OK checks Modify permission
 * and adds every selected user to the role over one opened connection, logging each addition. OK
 * and Cancel both end by writing script that closes the pop-up and refreshes the window that
 * opened it.
 */
using System;
using System.Data;
using Kentico.CMS.DataEngine;

namespace Kentico.CMS.CMSDesk
{
  public class AddUser : System.Web.UI.Page
  {
    /// <summary>
    /// Set in Page_Load on every request, postbacks included, so btnOK_Click uses the role ID from
    /// the current URL.
    /// </summary>
    protected int RoleID = 0;

    protected System.Web.UI.WebControls.Label lblHeader;
    protected System.Web.UI.WebControls.TextBox txtSearch;
    protected System.Web.UI.WebControls.Button btnSearch;
    protected System.Web.UI.WebControls.ListBox lstItems;
    protected System.Web.UI.WebControls.Button btnOK;
    protected System.Web.UI.WebControls.Button btnCancel;
    protected System.Web.UI.WebControls.Literal ltlScript;
    private System.Object designerPlaceholderDeclaration;

    #region "Web Form Designer generated code"

    [System.Diagnostics.DebuggerStepThrough()]
    private void InitializeComponent()
    {
      this.Load += new System.EventHandler(this.Page_Load);
      this.btnSearch.Click += new System.EventHandler(this.btnSearch_Click);
      this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
      this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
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

      // Appending "" turns a missing parameter into an empty string, so int.Parse throws
      // FormatException when roleid is absent or not numeric.
      RoleID = int.Parse(Request.QueryString["roleid"] + "");

      lblHeader.Text = ResMan.GetString("AddUser.Header");
      btnSearch.Text = ResMan.GetString("AddUser.SearchButton");
      btnOK.Text = ResMan.GetString("AddUser.OK");
      btnCancel.Text = ResMan.GetString("AddUser.Cancel");
    }

    private void btnSearch_Click(object sender, System.EventArgs e)
    {
      GeneralConnection gc = new GeneralConnection();
      DataSet ds = null;

      // Gets connection string
      gc.ConnectionString = Functions.GetConnectionString();
      // Doubling single quotes keeps a name with an apostrophe inside the quoted LIKE literals
      // below; for example, "O'N" becomes "O''N".
      string search = txtSearch.Text.Replace("'", "''");

      // Gets list of users which contain parameter
      ds = gc.ExecuteQuery("CMS.User.SelectList", null, "UserName LIKE '%" + search + "%' OR FirstName LIKE '%" + search + "%' OR MiddleName LIKE '%" + search + "%' OR LastName LIKE '%" + search + "%' OR FullName LIKE '%" + search + "%' OR Email LIKE '%" + search + "%' ", "Username");

      DataRow dr = null;
      // Process the list
      lstItems.Items.Clear();
      // Each row becomes one item with the text "Fullname (Username)" and the UserID as its value,
      // which btnOK_Click later sends as @UserID. The list is cleared first, so an empty result
      // leaves it empty.
      foreach (DataRow dr_loopVariable in ds.Tables[0].Rows)
      {
        dr = dr_loopVariable;
        // Create new item
        System.Web.UI.WebControls.ListItem item = new System.Web.UI.WebControls.ListItem(System.Convert.ToString(dr["Fullname"]) + " (" + System.Convert.ToString(dr["Username"]) + ")", System.Convert.ToString(dr["UserID"]));

        // Add item
        lstItems.Items.Add(item);
      }
    }

    private void btnOK_Click(object sender, System.EventArgs e)
    {
      // Check modify permissions
      if (!Functions.IsAuthorizedPerResource("CMS.Administration", "Modify"))
      {
        Functions.RedirectToAccessDenied("CMS.Administration", "Modify");
        return;
      }

      System.Web.UI.WebControls.ListItem item = null;

      // Create the DataConnection
      GeneralConnection gc = new GeneralConnection();
      // Each row is one parameter: column 0 holds the name and column 1 the value, and column 2 is
      // left null. Row 1 keeps @RoleID fixed, and row 0 is overwritten with each selected user's
      // ID inside the loop.
      object[,] param = new object[2, 3];

      // Add parameters RoleID
      param[1, 0] = "@RoleID";
      param[1, 1] = RoleID;

      // Gets connection string
      gc.ConnectionString = Functions.GetConnectionString();

      // Open the connection
      gc.DataConnection.Open();
      string userName = null;
      DataClass user = null;
      //  Add all selected users to role
      foreach (System.Web.UI.WebControls.ListItem item_loopVariable in lstItems.Items)
      {
        item = item_loopVariable;
        // Only selected items are added. With nothing selected, the connection is opened and
        // closed and the window still closes.
        if (item.Selected)
        {
          param[0, 0] = "@UserID";
          param[0, 1] = item.Value;
          gc.ExecuteQuery("CMS.User.AddToRole", param);

          // Log event
          userName = "";
          // The user is loaded through the same open connection only to get the stored user name
          // for the log. If no record is found, the message is just a comma followed by the item's
          // text.
          user = new DataClass("cms.user", item.Value, gc);
          if (!user.IsEmpty())
          {
            userName = System.Convert.ToString(user.GetValue("username"));
          }
          Functions.LogEvent("I", "CMS-Administration", "ADDUSERTOROLE", 0, "", userName + "," + item.Text);
        }
      }
      // Close the connection
      gc.DataConnection.Close();
      // This only queues script in the response, so the page finishes rendering before the browser
      // closes the pop-up.
      CloseWindow();
    }

    private void btnCancel_Click(object sender, System.EventArgs e)
    {
      CloseWindow();
    }

    #endregion

    #region "Other methods"

    /// <summary>
    /// Writes a script block that calls the client-side CloseAndRefresh function, which the
    /// rendered page has to define.
    /// </summary>
    private void CloseWindow()
    {
      // Close pop-up window and refresh the opener
      ltlScript.Text = "<script language=\"javascript\">";
      ltlScript.Text += " CloseAndRefresh(); ";
      ltlScript.Text += "</script>";
    }

    #endregion
  }
}
