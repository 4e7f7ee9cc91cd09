/*
 * Creates a new role or edits an existing one, depending on the "id" query parameter. With an id,
 * Modify permission is needed and that role is edited; without one, Create permission is needed
 * and RoleID stays 0. On the first load of an existing role, the text boxes and the ID label are
 * filled from the stored record. OK checks that both names are non-empty and that no other role
 * already uses the code name. It then inserts or updates the role over one connection, logs the
 * change, and shows errors or a success message in labels that Page_Load resets on each request.
 * Cancel writes script calling the client-side GoBack.
 */
using System;
using System.Data;
using Kentico.CMS.DataEngine;

namespace Kentico.CMS.CMSDesk
{
  public class EditRole : System.Web.UI.Page
  {
    protected int RoleID = 0;

    protected System.Web.UI.WebControls.Label lblHeader;
    protected System.Web.UI.WebControls.Label lblInfo;
    protected System.Web.UI.WebControls.Label lblError;
    protected System.Web.UI.WebControls.Label lblRoleID;
    protected System.Web.UI.WebControls.Label lblRoleIDValue;
    protected System.Web.UI.WebControls.Label lblRoleDisplayName;
    protected System.Web.UI.WebControls.TextBox txtRoleDisplayName;
    protected System.Web.UI.WebControls.Label lblRoleName;
    protected System.Web.UI.WebControls.TextBox txtRoleName;
    protected System.Web.UI.WebControls.Button btnOK;
    protected System.Web.UI.WebControls.Button btnCancel;
    protected System.Web.UI.WebControls.Literal ltlScript;
    private System.Object designerPlaceholderDeclaration;

    #region "Web Form Designer generated code"

    [System.Diagnostics.DebuggerStepThrough()]
    private void InitializeComponent()
    {
      this.Load += new System.EventHandler(this.Page_Load);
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
      // Gets id from url
      if ((Request.QueryString["id"] + "") != "")
      {
        // Check modify permissions
        if (!Functions.IsAuthorizedPerResource("CMS.Administration", "Modify"))
        {
          Functions.RedirectToAccessDenied("CMS.Administration", "Modify");
          return;
        }
        RoleID = int.Parse(Request.QueryString["id"] + "");
      }
      else
      {
        // Check create permissions
        if (!Functions.IsAuthorizedPerResource("CMS.Administration", "Create"))
        {
          Functions.RedirectToAccessDenied("CMS.Administration", "Create");
          return;
        }
        RoleID = 0;
      }

      // Hide current labels
      lblError.Text = "";
      // Both message labels are cleared on every request, so a message from an earlier postback
      // disappears unless btnOK_Click sets it again.
      lblError.Visible = false;
      lblInfo.Text = "";
      lblInfo.Visible = false;
      lblHeader.Text = ResMan.GetString("EditRole.Header");
      lblRoleID.Text = ResMan.GetString("EditRole.RoleID");

      lblRoleName.Text = ResMan.GetString("EditRole.RoleName");
      lblRoleDisplayName.Text = ResMan.GetString("EditRole.RoleDisplayName");

      btnOK.Text = ResMan.GetString("EditRole.OK");
      btnCancel.Text = ResMan.GetString("EditRole.Cancel");

      // if not is callback set the role properties inputs
      if (!Page.IsPostBack & RoleID != 0)
      {
        // Create the DataConnection
        GeneralConnection gc = new GeneralConnection(Functions.GetConnectionString());

        // Define the data class
        DataClass role = new DataClass("CMS.Role", RoleID, gc);
        // Reached only on the first load of an existing role. Postbacks skip it, so the text boxes
        // keep what the user typed.
        txtRoleName.Text = System.Convert.ToString(role.GetValue("RoleName"));
        txtRoleDisplayName.Text = System.Convert.ToString(role.GetValue("RoleDisplayName"));
        lblRoleIDValue.Text = System.Convert.ToString(role.GetValue("RoleID"));
      }
      else
      {
        // Runs for a new role and also on every postback. After OK is clicked, even an existing
        // role's ID label shows this text.
        lblRoleIDValue.Text = ResMan.GetString("EditRole.NoRoleIDValue");
      }
    }

    private void btnOK_Click(object sender, System.EventArgs e)
    {
      // Error message
      string roleError = "";

      GeneralConnection gc = null;
      // Uses the same layout as elsewhere: column 0 is the name and column 1 the value. Only
      // @RoleName is passed.
      string[,] param = new string[1, 3];
      System.Data.DataRow dr = null;
      System.Data.DataSet ds = null;
      string roleMessage = "";

      // Test empty string
      if (txtRoleName.Text.Trim() + "" == "")
      {
        // Messages build up separated by spaces, so two empty fields are reported together.
        // Because of Trim, input made only of spaces counts as empty.
        roleError = roleError + ResMan.GetString("EditRole.ErrorEmptyRoleName") + " ";
      }

      // Test empty string
      if (txtRoleDisplayName.Text.Trim() + "" == "")
      {
        roleError = roleError + ResMan.GetString("EditRole.ErrorEmptyRoleDisplayName") + " ";
      }

      // Test if roleName not exists
      if (roleError + "" == "")
      {
        param[0, 0] = "@RoleName";
        param[0, 1] = txtRoleName.Text.Trim();

        // Create the DataConnection 
        gc = new GeneralConnection(Functions.GetConnectionString());
        gc.DataConnection.Open();

        // Returns every role whose code name matches the trimmed input. The branch below decides
        // whether a match is a conflict.
        ds = gc.ExecuteQuery("CMS.Role.SelectByRoleName", param);

        // For a new role, any match is a conflict. For an existing role, only rows with a
        // different RoleID conflict, so saving a role under its own unchanged name passes.
        if (RoleID == 0)
        {
          if (ds.Tables[0].Rows.Count > 0)
          {
            roleError = roleError + ResMan.GetString("EditRole.ErrorExistingRoleName") + " ";
          }
        }
        else
        {
          foreach (System.Data.DataRow dr_loopVariable in ds.Tables[0].Rows)
          {
            dr = dr_loopVariable;
            if (System.Convert.ToInt32(dr["RoleID"]) != RoleID)
            {
              // The message is added once for each other role that matches, so several matches
              // repeat it.
              roleError = roleError + ResMan.GetString("EditRole.ErrorExistingRoleName") + " ";
            }
          }
        }

        // Save the role if there are no errors
        if (roleError + "" == "")
        {
          // Defines data class object
          if (RoleID == 0)
          {
            // Built without an ID, so Insert creates a record. The text boxes are then cleared,
            // and RoleID stays 0, so the next OK inserts another role.
            DataClass role = new DataClass("CMS.Role", gc);
            role.SetValue("RoleName", txtRoleName.Text);
            role.SetValue("RoleDisplayName", txtRoleDisplayName.Text);
            role.Insert();
            Functions.LogEvent("I", "CMS-Administration", "INSERTROLE", 0, "", txtRoleDisplayName.Text);

            // Empty text boxes
            txtRoleName.Text = "";
            txtRoleDisplayName.Text = "";

            roleMessage = ResMan.GetString("EditRole.ChangesInserted");
          }
          else
          {
            // Loads the stored role by RoleID through the already open connection and overwrites
            // both names before Update.
            DataClass role = new DataClass("CMS.Role", RoleID, gc);
            role.SetValue("RoleName", txtRoleName.Text);
            role.SetValue("RoleDisplayName", txtRoleDisplayName.Text);
            role.Update();
            Functions.LogEvent("I", "CMS-Administration", "UPDATEROLE", 0, "", txtRoleDisplayName.Text);
            roleMessage = ResMan.GetString("EditRole.ChangesSaved");
          }
        }

        // Close the connection
        gc.DataConnection.Close();
      }

      // Error and info labels are set independently. A validation error skips the save, so only
      // the error shows in that case.
      if (roleError + "" != "")
      {
        // Show error message
        lblError.Text = roleError;
        lblError.Visible = true;
      }

      if (roleMessage + "" != "")
      {
        // Show info message
        lblInfo.Text = roleMessage;
        lblInfo.Visible = true;
      }
    }

    /// <summary>
    /// Writes script calling the client-side GoBack function. Nothing is saved.
    /// </summary>
    private void btnCancel_Click(object sender, System.EventArgs e)
    {
      ltlScript.Text = "<script language=\"javascript\">";
      ltlScript.Text += " GoBack(); ";
      ltlScript.Text += "</script>";
    }

    #endregion
  }
}
