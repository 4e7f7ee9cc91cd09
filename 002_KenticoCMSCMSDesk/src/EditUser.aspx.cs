/*
 * Creates a new user or edits an existing one, depending on whether the id query string is
 * present. Page_Load checks Create or Modify permission and stores the ID, with 0 meaning a new
 * user. It sets captions and, only on the first request for an existing user, fills the boxes from
 * the CMS.User record. btnOK_Click validates the input and checks the user name against other
 * users over one open connection. It then inserts or updates the record, logs the event, and shows
 * an error or info label. The password mask constant ties both methods together.
 */
using System;
using System.Data;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

using Kentico.CMS.DataEngine;
using Kentico.CMS.CMSControls;

namespace Kentico.CMS.CMSDesk
{
	/// <summary>
	///	Edit user - Edit user to database
	/// </summary>
	public class EditUser : Page
	{
        /// <summary>
        /// Placeholder written into both password boxes for an existing user; btnOK_Click hashes
        /// and stores only a password that differs from it, so submitting the placeholder keeps the
        /// stored password.
        /// </summary>
        private const string cMaskPassword = "?!?!?!?!?!";

		// Current user ID
		protected int UserID;
		// Labels
        protected Label lblPreferredUICultureCode;
        protected Label lblStartingAliasPath;
        protected TextBox txtStartingAliasPath;
        protected TextBox txtPreferredUICultureCode;
        protected Label lblPreferredContentCultureCode;
        protected TextBox txtPreferredContentCultureCode;
		protected System.Web.UI.WebControls.Label lblHeader;
		protected System.Web.UI.WebControls.Label lblInfo;
		protected System.Web.UI.WebControls.Label lblError;
		protected System.Web.UI.WebControls.Label lblUserID;
		protected System.Web.UI.WebControls.Label lblUserName;
		protected System.Web.UI.WebControls.Label lblFullName;
		protected System.Web.UI.WebControls.Label lblFirstName;
		protected System.Web.UI.WebControls.Label lblMiddleName;
		protected System.Web.UI.WebControls.Label lblLastName;
		protected System.Web.UI.WebControls.Label lblUserIDValue;
		// Text boxes
		protected System.Web.UI.WebControls.TextBox txtUserName;
		protected System.Web.UI.WebControls.TextBox txtFullName;
		protected System.Web.UI.WebControls.TextBox txtFirstName;
		protected System.Web.UI.WebControls.TextBox txtMiddleName;
		protected System.Web.UI.WebControls.TextBox txtLastName;
		// Buttons
		protected System.Web.UI.WebControls.Button btnOK;
		protected System.Web.UI.WebControls.Label lblEmail;
		protected System.Web.UI.WebControls.TextBox txtEmail;
		protected System.Web.UI.WebControls.Button btnCancel;
		protected System.Web.UI.WebControls.Literal ltlScript;
		protected System.Web.UI.WebControls.Label lblPassword;
		protected System.Web.UI.WebControls.TextBox txtPassword;
		protected System.Web.UI.WebControls.Label lblPassword2;
		protected System.Web.UI.WebControls.TextBox txtPassword2;


		private void InitializeComponent()
		{
			this.Load += new System.EventHandler(this.Page_Load);
			this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
			this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
		}

		private void Page_Init(object sender, EventArgs e)
		{
			InitializeComponent();
		}


		private void Page_Load(object sender, EventArgs e)
		{
            GeneralConnection gc = null;
            DataClass user = null;
            
            // Get user ID
			if (Convert.ToString((Request.QueryString["id"]) + "") != "")
			{
				// An id in the query string means editing, which needs Modify; without one the
				// page creates a user and needs Create instead.
				if (!Functions.IsAuthorizedPerResource("CMS.Administration", "Modify"))
				{
					Functions.RedirectToAccessDenied("CMS.Administration", "Modify");
					return;
				}

				// The id must be a whole number, or Int32.Parse throws.
				UserID = Int32.Parse("" + Request.QueryString["id"]);
			}
			else
			{
				if (!Functions.IsAuthorizedPerResource("CMS.Administration", "Create"))
				{
					Functions.RedirectToAccessDenied("CMS.Administration", "Create");
					return;
				}

				// UserID 0 marks create mode, and the rest of the page tests for it.
				UserID = 0;
			}

            // Init validation label
			lblError.Text = "";
			// Both message labels start hidden on every request; btnOK_Click shows one again only
			// when it sets its text.
			lblError.Visible = false;
			lblInfo.Text = "";
			lblInfo.Visible = false;

			// Set labels
			lblHeader.Text = ResMan.GetString("EditUser.Header");
			lblUserID.Text = ResMan.GetString("EditUser.UserID");
			lblUserName.Text = ResMan.GetString("EditUser.UserName");
			lblFirstName.Text = ResMan.GetString("EditUser.FirstName");
			lblMiddleName.Text = ResMan.GetString("EditUser.MiddleName");
			lblLastName.Text = ResMan.GetString("EditUser.LastName");
			lblEmail.Text = ResMan.GetString("EditUser.Email");
			lblFullName.Text = ResMan.GetString("EditUser.FullName");
			btnOK.Text = ResMan.GetString("EditUser.OK");
            btnCancel.Text = ResMan.GetString("EditUser.Cancel");
			lblPassword.Text = ResMan.GetString("EditUser.Password");
			lblPassword2.Text = ResMan.GetString("EditUser.PasswordConfirm");
            lblPreferredUICultureCode.Text = ResMan.GetString("EditUser.PreferredUICultureCode");
            lblStartingAliasPath.Text = ResMan.GetString("EditUser.StartingAliasPath");
            lblPreferredContentCultureCode.Text = ResMan.GetString("EditUser.PreferredContentCultureCode");

            // On a postback the boxes keep what was posted, and a new user has no record to load,
            // so both cases skip the database read below.
            if (this.Page.IsPostBack | UserID == 0)
            {
                if (UserID == 0)
                {
                    // A new user has no ID yet, so a localized placeholder is shown instead.
                    lblUserIDValue.Text = ResMan.GetString("EditUser.NoUserIDValue");
                }
                return;
            }

	        gc = new GeneralConnection(Functions.GetConnectionString());
            // Loads the CMS.User row for UserID; each box below is filled from the column of that
            // name.
            user = new DataClass("CMS.User", UserID, gc);
            // Set user name
            txtUserName.Text = Convert.ToString(user.GetValue("UserName"));
            // Set first name
            txtFirstName.Text = Convert.ToString(user.GetValue("FirstName"));
            // Set last name
            txtLastName.Text = Convert.ToString(user.GetValue("LastName"));
            // Get full name
            txtFullName.Text = Convert.ToString(user.GetValue("FullName"));
            // Set middle name
            txtMiddleName.Text = Convert.ToString(user.GetValue("MiddleName"));
            // Set email
            txtEmail.Text = Convert.ToString(user.GetValue("Email"));
            // Set user ID
            lblUserIDValue.Text = Convert.ToString(user.GetValue("UserID"));
            // Set password							
            txtPassword.Attributes.Add("value", cMaskPassword);
            // The real password never reaches the page; both boxes carry the mask, so submitting
            // them unchanged passes the confirmation check and keeps the stored password.
            txtPassword2.Attributes.Add("value", cMaskPassword);
            txtPreferredUICultureCode.Text = Convert.ToString(user.GetValue("PreferredUICultureCode"));
            txtPreferredContentCultureCode.Text = Convert.ToString(user.GetValue("PreferredContentCultureCode"));
            txtStartingAliasPath.Text = Convert.ToString(user.GetValue("StartingAliasPath"));
            return;
		}

		private void btnOK_Click(object sender, EventArgs e)
		{
            // Each validation message is appended with a trailing space, so several problems show
            // together; an empty string means the input passed.
            string errorMessage = "";
            GeneralConnection gc = null;
            // One row holds the user name parameter's name and value; the third column is left
            // unset.
            string[,] queryParameterss = new string[1, 3];
            DataRow currentRow = null;
            DataSet ds = null;
            string validationMessage = null;
            DataClass user = null;

			// Check user name
			if ((this.txtUserName.Text.Trim()) + "" == "")
			{
                errorMessage = errorMessage + ResMan.GetString("EditUser.ErrorEmptyUserName") + " ";
			}

			// Check person's full name
			if ((this.txtFullName.Text.Trim()) + "" == "")
			{
                errorMessage = errorMessage + ResMan.GetString("EditUser.ErrorEmptyFullName") + " ";
			}

			// Check password confirmation 
			if (txtPassword.Text != txtPassword2.Text)
			{
                errorMessage = errorMessage + ResMan.GetString("EditUser.ErrorPasswordConfirmation") + " ";
                // On a mismatch both boxes are emptied; an existing user gets the mask back, so the
                // stored password is kept unless a new one is typed.
                txtPassword.Text = "";
                txtPassword.Attributes.Remove("value");
                txtPassword2.Text = "";
                txtPassword2.Attributes.Remove("value");
                if (UserID != 0)
                {
                    txtPassword.Attributes.Add("value", cMaskPassword);
                    txtPassword2.Attributes.Add("value", cMaskPassword);
                }
            }

			// Check if entered values are valid
			if ((errorMessage + "") == "")
			{
				queryParameterss[0, 0] = "@UserName";
				queryParameterss[0, 1] = this.txtUserName.Text.Trim();

				// Create connection object
                gc = new GeneralConnection(Functions.GetConnectionString());
 
                // Opened here and closed after the save, so the name lookup, the record load and
                // the insert or update share one connection.
                gc.DataConnection.Open();
                ds = gc.ExecuteQuery("CMS.User.SelectByUserName", queryParameterss);

				if (UserID == 0)
				{
                    // For a new user, any existing row with this name is a conflict.
                    if (ds.Tables[0].Rows.Count > 0)
                    {
                        errorMessage = errorMessage + ResMan.GetString("EditUser.ErrorExistingUserName") + " ";
                    }
                }
				else
				{
                    foreach (DataRow currentRow_loopVariable in ds.Tables[0].Rows)
                    {
                        currentRow = currentRow_loopVariable;
                        // When editing, the user's own row is expected, and only a row with
                        // another ID is a conflict. For example, renaming user 5 to a name held by
                        // user 7 returns a row with UserID 7, which adds the error. One message is
                        // appended for each such row.
                        if (Convert.ToInt32(currentRow["UserID"]) != UserID)
                        {
                            errorMessage = errorMessage + ResMan.GetString("EditUser.ErrorExistingUserName") + " ";
                        }
                    }
                }

                // Update/create new user
                if ((errorMessage + "") == "")
                {
                    if (UserID == 0)
                    {
                        // A DataClass built without an ID starts a new CMS.User record, which
                        // Insert adds.
                        user = new DataClass("CMS.User", gc);
                        user.SetValue("UserName", txtUserName.Text);
                        user.SetValue("FirstName", txtFirstName.Text);
                        user.SetValue("MiddleName", txtMiddleName.Text);
                        user.SetValue("LastName", txtLastName.Text);
                        user.SetValue("FullName", txtFullName.Text);
                        user.SetValue("Email", txtEmail.Text);
                        // Culture codes and the starting path are trimmed before saving, while the
                        // name and e-mail fields are stored as typed.
                        user.SetValue("PreferredUICultureCode", txtPreferredUICultureCode.Text.Trim());
                        user.SetValue("PreferredContentCultureCode", txtPreferredContentCultureCode.Text.Trim());
                        user.SetValue("StartingAliasPath", txtStartingAliasPath.Text.Trim());
                        // A password box still holding the mask leaves UserPassword unset; any
                        // other text, including an empty one, is hashed with GetPasswordHash and
                        // saved.
                        if (txtPassword.Text != cMaskPassword)
                        {
                            user.SetValue("UserPassword", TreeEngine.Functions.GetPasswordHash(txtPassword.Text));
                        }

                        user.Insert();
                        Functions.LogEvent("I", "CMS-Administration", "CREATEUSER", 0, "", txtUserName.Text);

                        // After an insert the form is cleared for the next user, and the mask is
                        // put back into both password boxes.
                        this.txtUserName.Text = "";
                        this.txtFullName.Text = "";
                        this.txtFirstName.Text = "";
                        this.txtMiddleName.Text = "";
                        this.txtLastName.Text = "";
                        this.txtEmail.Text = "";
                        this.txtPassword.Text = cMaskPassword;
                        this.txtPassword2.Text = cMaskPassword;
                        this.txtPreferredUICultureCode.Text = "";
                        this.txtPreferredContentCultureCode.Text = "";
                        this.txtStartingAliasPath.Text = "";

                        validationMessage = ResMan.GetString("EditUser.ChangesInserted");
                    }
                    else
                    {
                        // Loads the existing record, overwrites the fields below and writes it
                        // back with Update.
                        user = new DataClass("CMS.User", UserID, gc);

                        user.SetValue("UserName", txtUserName.Text);
                        user.SetValue("FirstName", txtFirstName.Text);
                        user.SetValue("MiddleName", txtMiddleName.Text);
                        user.SetValue("LastName", txtLastName.Text);
                        user.SetValue("FullName", txtFullName.Text);
                        user.SetValue("Email", txtEmail.Text);
                        user.SetValue("PreferredUICultureCode", txtPreferredUICultureCode.Text.Trim());
                        user.SetValue("PreferredContentCultureCode", txtPreferredContentCultureCode.Text.Trim());
                        user.SetValue("StartingAliasPath", txtStartingAliasPath.Text.Trim());
                        if (txtPassword.Text != cMaskPassword)
                        {
                            user.SetValue("UserPassword", TreeEngine.Functions.GetPasswordHash(txtPassword.Text));
                        }

                        user.Update();
                        Functions.LogEvent("I", "CMS-Administration", "UPDATEUSER", 0, "", txtUserName.Text);
                        validationMessage = ResMan.GetString("EditUser.ChangesSaved");

                        // GoBack only queues client script, so the info label below is still set
                        // and rendered with it.
                        GoBack();
                    }

                    // Reload culture information in session
                    HttpContext.Current.Session["CMSUserPreferredUICulture"] = null;
                    HttpContext.Current.Session["CMSPreferredCulture"] = null;
                    Functions.GetPreferredContentCultureCode();
                    Functions.GetPreferredUICulture();
				}

				// Close connection
				gc.DataConnection.Close();
			}

            // Display validation message
			if ((errorMessage + "") != "")
			{
				lblError.Text = errorMessage;
				lblError.Visible = true;
			}

			// The info label never shows with the error label, because validationMessage is set
			// only when errorMessage stayed empty.
			if ((validationMessage + "") != "")
			{
				lblInfo.Text = validationMessage;
				lblInfo.Visible = true;
			}
		}

		private void btnCancel_Click(object sender, EventArgs e)
		{
			GoBack();
			return;
		}

		private void GoBack()
		{
			// Writes a script block into ltlScript that calls the client-side GoBack function when
			// the browser runs the rendered page.
			ltlScript.Text = "<script language=\"javascript\">";
			ltlScript.Text += " GoBack(); ";
			ltlScript.Text += "</script>";
		}

		protected override void OnInit(EventArgs e)
		{
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
			// Runs after InitializeComponent, so the handlers are attached before the base class
			// raises Init and Load.
			base.OnInit(e);
		}
	}
}
