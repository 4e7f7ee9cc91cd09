/*
 * Creates or edits one relationship name record, which has a code name and a display name.
 * Page_Load checks read rights and keeps the record ID in ViewState from the first request, where
 * 0 means a new record, and on the first request for an existing record fills the form.
 * btnOK_Click checks Create or Modify rights, requires both names and rejects a code name held by
 * another record. It then inserts the record inside a transaction or updates it. After an insert,
 * the new ID goes into ViewState so later saves update that record.
 */
using System;
using System.Data;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

using Kentico.CMS.DataEngine;
using Kentico.CMS.TreeEngine;

namespace Kentico.CMS.CMSDesk
{
	public class RelationshipNameEdit : System.Web.UI.Page
	{
	#region "Variables"
		
		/// <summary>
		/// Read back from ViewState on every load; 0 means no record has been saved yet.
		/// </summary>
		protected int RelationshipNameID;

		protected Label lblHeader;
		protected Label lblError;
		protected Label lblInfo;
		protected Label lblRelationshipNameID;
		protected Label lblRelationshipNameIDValue;
		protected Label lblRelationshipDisplayName;
		protected Label lblRelationshipName;
		protected Button btnOK;
		protected Button btnCancel;
		protected TextBox txtRelationshipDisplayName;
		protected TextBox txtRelationshipName;
		protected Literal ltlScript;

		// Placeholder declaration required by the Web Form Designer
		private object designerPlaceholderDeclaration;
		
	#endregion


	#region "Web Form Designer generated code"

		[System.Diagnostics.DebuggerStepThrough()]
		private void InitializeComponent()
		{
			this.Load += new EventHandler(Page_Load);
			btnCancel.Click += new EventHandler(btnCancel_Click);
			btnOK.Click += new EventHandler(btnOK_Click);
		}

		private void Page_Init(object sender, EventArgs e)
		{
			InitializeComponent();
		}

		protected override void OnInit(EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}

	#endregion


	#region "Methods"
		
		/// <summary>
		/// Page Load
		/// </summary>
		private void Page_Load(object sender, EventArgs e)
		{
			// Check permissions
			if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Read"))
			{
				Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Read");
				return;
			}

			// Hide the disabled modules
			Functions.RedirectExpressEdition("CMSDesk.RelationshipNames");

			// The ID is taken from the query string only while ViewState has none. Once
			// btnOK_Click stores a new ID, for example 7, later postbacks use 7 even when the URL
			// has no id.
			if (ViewState["RelationshipNameID"] == null)
			{
				// An empty or whitespace-only id gives 0; non-numeric text makes int.Parse throw.
				if ((Convert.ToString("") + Request.QueryString["id"] + "").Trim() + "" == "")
				{
					ViewState["RelationshipNameID"] = 0;
				}
				else
				{
					ViewState["RelationshipNameID"] = int.Parse(Convert.ToString("") + Request.QueryString["id"] + "");
				}
			}
			RelationshipNameID = int.Parse(Convert.ToString(ViewState["RelationshipNameID"]));

			lblError.Text = "";
			lblInfo.Text = "";
			lblHeader.Text = ResMan.GetString("RelationshipNameEdit.Header");
			lblRelationshipNameID.Text = ResMan.GetString("RelationshipNameEdit.RelationshipNameID");
			lblRelationshipName.Text = ResMan.GetString("RelationshipNameEdit.RelationshipName");
			lblRelationshipDisplayName.Text = ResMan.GetString("RelationshipNameEdit.RelationshipDisplayName");
			btnOK.Text = ResMan.GetString("RelationshipNameEdit.OK");
			btnCancel.Text = ResMan.GetString("RelationshipNameEdit.Cancel");
			
			// The record is read only on the first request and only for an existing ID.
			if (!Page.IsPostBack & RelationshipNameID != 0)
			{
				// Get the relationship name info
				GeneralConnection conn = new GeneralConnection(Functions.GetConnectionString());
				DataClass rn = new DataClass("CMS.RelationshipName", RelationshipNameID, conn);
				
				// Display relationship name data
				txtRelationshipName.Text = Convert.ToString(rn.GetValue("RelationshipName"));
				txtRelationshipDisplayName.Text = Convert.ToString(rn.GetValue("RelationshipDisplayName"));				
				lblRelationshipNameIDValue.Text = Convert.ToString(rn.GetValue("RelationshipNameID"));
			}
			// Page_Load runs before the click handler. So on the postback that inserts a record,
			// this placeholder is set first and then replaced with the new ID by btnOK_Click.
			if (RelationshipNameID == 0)
			{
				lblRelationshipNameIDValue.Text = ResMan.GetString("RelationshipNameEdit.NoRelationshipNameIDValue");
			}
		}

		/// <summary>
		/// Cancel button clicked
		/// </summary>
		private void btnCancel_Click(object sender, EventArgs e)
		{


			// The script defines Cancel() and calls it at once, which sends the browser to
			// RelationshipNamesList.aspx.
			ltlScript.Text = "<script language=\"javascript\">";
			ltlScript.Text += " function Cancel()";
			ltlScript.Text += " {";
			ltlScript.Text += "   document.location.href='RelationshipNamesList.aspx';";
			ltlScript.Text += " }";
			ltlScript.Text += " Cancel(); ";
			ltlScript.Text += "</script>";

		}

		/// <summary>
		/// OK button clicked
		/// </summary>
		private void btnOK_Click(object sender, EventArgs e)
		{
			// An ID of 0 needs Create rights; any other ID needs Modify rights.
			if (RelationshipNameID == 0)
			{
				// Check "create" permission
				if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Create"))
				{
					Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Create");
					return;
				}
			}
			else
			{
				// Check "modify" permission
				if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Modify"))
				{
					Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Modify");
					return;
				}
			}

			string errorMessage = "";
			GeneralConnection conn = null;
			string[,] pars = new string[1, 3];
			DataRow dr = null;
			string infoMessage = "";
			DataClass relationshipNameObj = null;
			DataSet rnDataset = null;

			// The trimmed values are written back into the boxes, so the user sees what is
			// validated and stored.
			txtRelationshipName.Text = txtRelationshipName.Text.Trim();
			txtRelationshipDisplayName.Text = txtRelationshipDisplayName.Text.Trim();

			if (Convert.ToString("") + txtRelationshipName.Text + "" == "")
			{
				errorMessage += ResMan.GetString("RelationshipNameEdit.ErrorEmptyRelationshipName") + " ";
			}

			if (Convert.ToString("") + txtRelationshipDisplayName.Text + "" == "")
			{
				errorMessage += ResMan.GetString("RelationshipNameEdit.ErrorEmptyRelationshipDisplayName") + " ";
			}

			if ("" + errorMessage == "")
			{
				// Check if the relationship name is unique
				pars[0, 0] = "@RelationshipName";
				// The uniqueness query gets the trimmed code name as @RelationshipName.
				pars[0, 1] = txtRelationshipName.Text;

				conn = Functions.GetTreeProvider().Connection;
				conn.DataConnection.Open();
				rnDataset = conn.ExecuteQuery("CMS.RelationshipName.SelectByRelationshipName", pars);

				// For a new record, any match is a conflict. For an existing record, only rows
				// with a different ID conflict: editing ID 7 to a name held by ID 3 fails, but
				// keeping its own name does not.
				if (RelationshipNameID == 0)
				{
					if (rnDataset.Tables[0].Rows.Count > 0)
					{
						errorMessage += ResMan.GetString("RelationshipNameEdit.ErrorExistingRelationshipName") + " ";
					}
				}
				else
				{
					foreach (DataRow tempDr in rnDataset.Tables[0].Rows)
					{
						dr = tempDr;
						if (Convert.ToInt32(dr["RelationshipNameID"]) != RelationshipNameID)
						{
							// The message is appended once for each conflicting row.
							errorMessage += ResMan.GetString("RelationshipNameEdit.ErrorExistingRelationshipName") + " ";
						}
					}
				}
				
				if ("" + errorMessage == "")
				{
					if (RelationshipNameID == 0)
					{
						// The insert runs inside a transaction. If it fails, the transaction is
						// rolled back, the connection is closed and the exception is thrown again,
						// so the lines after the try block do not run.
						conn.DataConnection.Open();
						conn.DataConnection.BeginTransaction();

						try
						{
							relationshipNameObj = new DataClass("CMS.RelationshipName", conn);
							relationshipNameObj.SetValue("RelationshipName", txtRelationshipName.Text);
							relationshipNameObj.SetValue("RelationshipDisplayName", txtRelationshipDisplayName.Text);

							relationshipNameObj.Insert();

							// The new ID is read back from the object after Insert and shown at
							// once.
							lblRelationshipNameIDValue.Text = Convert.ToInt32(relationshipNameObj.GetValue("RelationshipNameID")).ToString();
						}
						catch (Exception ex)
						{
							conn.DataConnection.RollbackTransaction();
							conn.DataConnection.Close();
							throw ex;
						}

						// Commit the transaction
						conn.DataConnection.CommitTransaction();
						conn.DataConnection.Close();

						// Storing the new ID makes the next OK click update this record instead of
						// inserting another one.
						ViewState["RelationshipNameID"] = Convert.ToInt32(relationshipNameObj.GetValue("RelationshipNameID"));

						infoMessage = ResMan.GetString("RelationshipNameEdit.ChangesSaved");
					}
					else
					{
						// An existing record is loaded by its ID, changed and updated without an
						// explicit transaction.
						relationshipNameObj = new DataClass("CMS.RelationshipName", RelationshipNameID, conn);

						relationshipNameObj.SetValue("RelationshipName", txtRelationshipName.Text);

						relationshipNameObj.SetValue("RelationshipDisplayName", txtRelationshipDisplayName.Text);

						relationshipNameObj.Update();

						infoMessage = ResMan.GetString("RelationshipNameEdit.ChangesSaved");
					}
				}
				// The connection is closed after the checks, whether or not a save took place.
				conn.DataConnection.Close();
			}

			// Show error message
			if ("" + errorMessage != "")
			{
				lblError.Text = errorMessage;
			}

			// Show info message
			if ("" + infoMessage != "")
			{
				// The info message is set only when a save ran, which happens only when no error
				// was collected.
				lblInfo.Text = infoMessage;
			}

		}

	#endregion
	}
}
