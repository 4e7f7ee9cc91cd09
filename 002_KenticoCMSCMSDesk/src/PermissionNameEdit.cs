/*
 * Creates or edits one permission record in CMS.Permission that belongs either to a data class or
 * to a resource. Page_Load reads id, resourceid and classid from the query string into fields,
 * each defaulting to 0. On first load of an existing permission it fills the form through
 * DataClass. btnOK_Click validates both names and checks that the name is unique within the same
 * class or resource, then inserts or updates through DataClass on one shared open connection. A
 * classid above 0 takes precedence over resourceid in both the uniqueness query and the saved
 * record.
 */
namespace Kentico.CMS.CMSDesk
{
	using System;
	using System.Data;
	using System.Web;
	using System.Web.UI.WebControls;
	using System.Web.UI.HtmlControls;
	using Kentico.CMS.DataEngine;

	public class PermissionNameEdit : System.Web.UI.Page
	{
		protected System.Web.UI.WebControls.Label lblError;
		protected System.Web.UI.WebControls.Label lblInfo;
		protected System.Web.UI.WebControls.Label lblHeader;
		protected System.Web.UI.WebControls.Button btnOK;
		protected System.Web.UI.WebControls.Button btnCancel;
		protected System.Web.UI.WebControls.Literal ltlScript;
		protected System.Web.UI.WebControls.Label lblPermissionID;
		protected System.Web.UI.WebControls.Label lblPermissionIDValue;
		protected System.Web.UI.WebControls.Label lblPermissionDisplayName;
		protected System.Web.UI.WebControls.Label lblPermissionName;
		protected System.Web.UI.WebControls.TextBox txtPermissionDisplayName;
		protected System.Web.UI.WebControls.TextBox txtPermissionName;

		#region "Automatic Web designer code"

		private System.Object designerPlaceholderDeclaration;
		
		private void Page_Init(object sender, System.EventArgs e) 
		{
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
		}

		protected override void OnInit(System.EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}

		/// <summary>
		/// Required method for Designer support.
		/// </summary>
		[System.Diagnostics.DebuggerStepThrough()]
		private void InitializeComponent()
		{
			this.Load += new System.EventHandler(this.Page_Load);
			this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
			this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
		}
		
		#endregion
		/// <summary>
		/// Set from the query string on every request, so btnOK_Click sees the same values as
		/// Page_Load; 0 means absent, and a permissionID of 0 means a new record.
		/// </summary>
		protected int permissionID, classID, resourceID;

		private void Page_Load(object sender, System.EventArgs e)
		{
			//Check that current user has read permissions for MetaDesigner
			if ( !Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Read") ) 
			{
				// if not redirect to access denied page
				Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Read");
				return;
			}

			GeneralConnection generalConn = null;
			DataClass dsClass = null;
			//Check parameters
			if ( ""+Request.QueryString["id"]+"" != "" ) 
			{
				// A non-numeric value makes int.Parse throw; the same holds for resourceid and
				// classid below.
				permissionID = int.Parse(""+Request.QueryString["id"]+"");
			} 
			else 
			{
				permissionID = 0;
			}

			//Check parameters
			if ( ""+Request.QueryString["resourceid"]+"" != "" ) 
			{
				resourceID = int.Parse(""+Request.QueryString["resourceid"]+"");
			} 
			else 
			{
				resourceID = 0;
			}

			//Check parameters
			if ( ""+Request.QueryString["classid"]+"" != "" ) 
			{
				classID = int.Parse(""+Request.QueryString["classid"]+"");
			} 
			else 
			{
				classID = 0;
			}

			//Hide error label
			lblError.Text = "";
			lblError.Visible = false;
			lblInfo.Text = "";
			lblInfo.Visible = false;
			//Set header and conditions texts
			lblHeader.Text = ResMan.GetString("PermissionNameEdit.Header");
			lblPermissionID.Text = ResMan.GetString("PermissionNameEdit.PermissionID");
			lblPermissionName.Text = ResMan.GetString("PermissionNameEdit.PermissionName");
			lblPermissionDisplayName.Text = ResMan.GetString("PermissionNameEdit.PermissionDisplayName");
			btnOK.Text = ResMan.GetString("PermissionNameEdit.OK");
			btnCancel.Text = ResMan.GetString("PermissionNameEdit.Cancel");
			// The else branch runs for a new record and also on any postback, so the ID label then
			// shows the no-ID text.
			if ((this.Page.IsPostBack == false & !(permissionID == 0))) 
			{
				//Load permission using data class
				generalConn = new GeneralConnection(Functions.GetConnectionString());
				dsClass = new DataClass("CMS.Permission", permissionID, generalConn);
				txtPermissionName.Text = Convert.ToString(dsClass.GetValue("PermissionName"));
				txtPermissionDisplayName.Text = Convert.ToString(dsClass.GetValue("PermissionDisplayName"));
				lblPermissionIDValue.Text = Convert.ToString(dsClass.GetValue("PermissionID"));
			} 
			else 
			{
				//Display message stating no permission id is avaliable
				lblPermissionIDValue.Text = ResMan.GetString("PermissionNameEdit.NoPermissionIDValue");
			}
		}

		private void btnOK_Click(object sender, System.EventArgs e)
		{
			//Check that current user has create/modify permissions for MetaDesigner
			if ( (permissionID == 0)) 
			{
				if ( !Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Create") ) 
				{
					Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Create");
					return;
				}
			} 
			else 
			{
				if ( !Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Modify") ) 
				{
					Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Modify");
					return;
				}
			}
			string errorMessage = "";
			GeneralConnection generalConn = null;
			// Each row holds a parameter name and value for the stored queries; the second row
			// carries the class or resource scope.
			string[,] parameters = new string[2,3];
			DataRow dr = null;
			DataSet ds = null;
			string infoMessage = null;
			DataClass dsClass = null;

			//Validate values
			if ( (""+txtPermissionName.Text.Trim()) == "" ) 
			{
				errorMessage = errorMessage + ResMan.GetString("PermissionNameEdit.ErrorEmptyPermissionName") + " ";
			}
			if ( (""+txtPermissionDisplayName.Text.Trim()) == "" ) 
			{
				errorMessage = errorMessage + ResMan.GetString("PermissionNameEdit.ErrorEmptyPermissionDisplayName") + " ";
			}

			//If there are no errors, update/insert data
			if ( (""+errorMessage) == "" ) 
			{
				//Check that permission name is unique
				parameters[0,0] = "@PermissionName";
				parameters[0,1] = txtPermissionName.Text.Trim();
				generalConn = new GeneralConnection(Functions.GetConnectionString());
				// The connection is opened once here, reused by the query and by the DataClass
				// insert or update below, and closed after saving.
				generalConn.DataConnection.Open();
				if (classID > 0) 
				{
					parameters[1,0] = "@ClassID";
					parameters[1,1] = classID.ToString();
					ds = generalConn.ExecuteQuery("CMS.Permission.SelectByPermissionNameAndClassID", parameters);
				} 
				else 
				{
					parameters[1,0] = "@ResourceID";
					parameters[1,1] = resourceID.ToString();
					ds = generalConn.ExecuteQuery("CMS.Permission.SelectByPermissionNameAndResourceID", parameters);
				}

				//If permissionID == 0 => new record has to be inserted. If some record returned => error
				if (permissionID == 0) 
				{
					// For a new record, any existing row with this name in the same scope is a
					// conflict.
					if(ds.Tables[0].Rows.Count > 0)
					{
						errorMessage = errorMessage + ResMan.GetString("PermissionNameEdit.ErrorExistingPermissionName") + " ";
					}
				}
				else //check if any record with current name is different from currently edited
				{
					// When editing, a match is a conflict only if it is another permission, since
					// the edited record may find itself. Each conflicting row appends the message,
					// so two duplicates show it twice.
					foreach (DataRow loopVariable in ds.Tables[0].Rows)
					{
						dr = loopVariable;
						if(Convert.ToInt32(dr["permissionID"]) != permissionID)
						{
							errorMessage = errorMessage + ResMan.GetString("PermissionNameEdit.ErrorExistingPermissionName") + " ";
						}
					}
				}

				//If no other permission name exists, save changes
				if ( (""+errorMessage) == "" ) 
				{
					if ( (permissionID == 0)) 
					{
						//INSERT new record
						dsClass = new DataClass("CMS.Permission", generalConn);
						dsClass.SetValue("PermissionName", txtPermissionName.Text);
						dsClass.SetValue("PermissionDisplayName", txtPermissionDisplayName.Text);
						if (classID > 0) 
						{
							// Only one owner column is set: ClassID when a class is given,
							// otherwise ResourceID, which is 0 if neither was passed.
							dsClass.SetValue("ClassID", classID);
						} 
						else 
						{
							dsClass.SetValue("ResourceID", resourceID);
						}
						dsClass.Insert();
						// The fields are cleared after an insert, but permissionID stays 0, so
						// submitting again inserts another record rather than updating this one.
						txtPermissionName.Text = "";
						txtPermissionDisplayName.Text = "";
						infoMessage = ResMan.GetString("PermissionEdit.ChangesInserted");
					} 
					else 
					{
						//UPDATE existing record
						dsClass = new DataClass("CMS.Permission", permissionID, generalConn);
						dsClass.SetValue("PermissionName", txtPermissionName.Text);
						dsClass.SetValue("PermissionDisplayName", txtPermissionDisplayName.Text);
						if (classID > 0) 
						{
							dsClass.SetValue("ClassID", classID);
						} 
						else 
						{
							dsClass.SetValue("ResourceID", resourceID);
						}
						dsClass.Update();
						infoMessage = ResMan.GetString("PermissionNameEdit.ChangesSaved");
					}
				}
				generalConn.DataConnection.Close();
			}

			//Show validation result
			if ( (""+errorMessage) != "" ) 
			{
				lblError.Text = errorMessage;
				lblError.Visible = true;
			}
			if ( (""+infoMessage) != "" ) 
			{
				lblInfo.Text = infoMessage;
				lblInfo.Visible = true;
			}
		}

		private void btnCancel_Click(object sender, System.EventArgs e)
		{
			//Return to list
			ltlScript.Text = "<script language=\"javascript\">";
			// The class and resource IDs from the query string are passed to the client-side
			// Cancel function so it can return to the right list.
			ltlScript.Text += " Cancel('" + Request.QueryString["classid"] + "', '" + Request.QueryString["resourceid"] + "'); ";
			ltlScript.Text += "</script>";
		}
	}
}
