/*
 * Creates and edits BizForm definitions. With no id in the query string the page is in create
 * mode: btnOK_Click validates the input, creates a SQL table holding only an ItemID identity key,
 * and builds schema.config and Forms\default.config from that table's schema under the metadata
 * path. It then inserts the CMS.BizForm record and redirects back with the new id and newForm=1.
 * With an id, the first request loads the record into the text boxes, locks the name fields and
 * hands the form to BizFormDesigner1, and OK updates only the editable columns. ValidateForm
 * gathers every error message into one string, which btnOK_Click shows instead of saving.
 */
namespace Kentico.CMS.CMSDesk
{
	using System;
	using System.ComponentModel;
	using System.Configuration;
	using System.Data;
	using System.Data.OleDb;
	using System.Data.SqlClient;
	using System.Web;
	using System.Web.SessionState;
	using System.Web.UI;
	using System.Web.UI.HtmlControls;
	using System.Web.UI.WebControls;
	using System.Text;
	using System.Text.RegularExpressions;
	using System.Xml;

	using Kentico.CMS.DataEngine;
	using Kentico.CMS.MetadataEngine;


	public class EditBizForm : System.Web.UI.Page
	{
		protected System.Web.UI.WebControls.Label lblHeader;
		protected System.Web.UI.WebControls.Label lblInfo;
		protected System.Web.UI.WebControls.Label lblError;
		protected System.Web.UI.WebControls.Panel pnlFields;
		protected System.Web.UI.WebControls.Label lblFormDisplayName;
		protected System.Web.UI.WebControls.TextBox txtFormDisplayName;
		protected System.Web.UI.WebControls.Label lblFormName;
		protected System.Web.UI.WebControls.TextBox txtFormName;
		protected System.Web.UI.WebControls.Label lblFormTableName;
		protected System.Web.UI.WebControls.TextBox txtFormTableName;
		protected System.Web.UI.WebControls.CheckBox chkFormSendData;
		protected System.Web.UI.WebControls.Label lblFormSendData;
		protected System.Web.UI.WebControls.Label lblFormAction;
		protected System.Web.UI.WebControls.RadioButton radFormAction1;
		protected System.Web.UI.WebControls.RadioButton radFormAction2;
		protected System.Web.UI.WebControls.RadioButton radFormAction3;
		protected System.Web.UI.WebControls.RadioButton radFormAction4;
		protected System.Web.UI.WebControls.Button btnAddField;
		protected System.Web.UI.WebControls.Button btnOK;
		protected System.Web.UI.WebControls.Button btnCancel;
		protected System.Web.UI.WebControls.Literal ltlScript;
		protected System.Web.UI.WebControls.Label lblFormSendFromEmail;
		protected System.Web.UI.WebControls.TextBox txtFormSendFromEmail;
		protected System.Web.UI.WebControls.Label lblFormSendToEmail;
		protected System.Web.UI.WebControls.TextBox txtFormSendToEmail;
		protected System.Web.UI.WebControls.Label lblFormDisplayText;
		protected System.Web.UI.WebControls.TextBox txtFormDisplayText;
		protected System.Web.UI.WebControls.Label lblFormRedirectToUrl;
		protected System.Web.UI.WebControls.TextBox txtFormRedirectToUrl;
		protected System.Web.UI.WebControls.Label lblFormClearAfterSave;
		protected System.Web.UI.WebControls.Label lblFormNoAction;
		protected BizFormDesigner BizFormDesigner1;
		protected System.Web.UI.WebControls.Label FormFieldsSubTitle;
		protected System.Web.UI.WebControls.Label lblInsertInfo;
		protected System.Web.UI.WebControls.PlaceHolder plcInsertInfo;
		private System.Object designerPlaceholderDeclaration;

		/// <summary>
		/// Zero means a new form. Page_Load sets this from the id query parameter on every request,
		/// before any button handler reads it.
		/// </summary>
		protected int FormID = 0;

		protected System.Web.UI.WebControls.Literal ltlConfirmScript;
		
		private void Page_Init(object sender, System.EventArgs e)
		{
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
		}

		protected override void OnInit(EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		[System.Diagnostics.DebuggerStepThrough]
		private void InitializeComponent()
		{    
			this.Load += new System.EventHandler(this.Page_Load);
			this.btnAddField.Click += new System.EventHandler(this.btnAddField_Click);
			this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
			this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
		}

		private void Page_Load(object sender, System.EventArgs e)
		{
			ltlConfirmScript.Text = "<input type=\"hidden\" id=\"confirmationText\" value=\"" + 
				ResMan.GetString("EditBizForm.ConfirmDelete") + "\">";
		 
			// Appending "" turns a missing parameter into "", so an absent or empty id both mean
			// create mode and need the CreateForm permission; a non-numeric id makes int.Parse
			// throw.
			if (Request.QueryString["id"] + "" != "")
			{
				if (!Functions.IsAuthorizedPerResource("BizForms.BizForms", "EditForm"))
				{
					Functions.RedirectToAccessDenied("BizForms.BizForms", "EditForm");
					return;
				}		
				FormID = int.Parse(Convert.ToString(Request.QueryString["id"]));
			}
			else 
			{
				if (!Functions.IsAuthorizedPerResource("BizForms.BizForms", "CreateForm"))
				{
					Functions.RedirectToAccessDenied("BizForms.BizForms", "CreateForm");
					return;
				}		
				FormID = 0;
			}


			lblError.Text = "";
			this.lblError.Visible = false;
			
			// newForm is added by the redirect at the end of form creation in btnOK_Click, so the
			// new-form message shows on the page that first opens the created form.
			if (Request.QueryString["newForm"] + "" != "")
			{
				lblInfo.Text = ResMan.GetString("EditBizForm.NewForm");
				this.lblInfo.Visible = true;
			}
			else 
			{		
				lblInfo.Text = "";
				this.lblInfo.Visible = false;
			}

			// BizFormDesigner1 writes its errors into this page's error label.
			BizFormDesigner1.ErrorLabel = lblError;
			
			// The field panel is shown only for an existing form, which already has a table for
			// BizFormDesigner1 to work on.
			if (FormID == 0)
			{
				pnlFields.Visible = false;
			}
			else
			{
				pnlFields.Visible = true;
			}
		
			lblHeader.Text = ResMan.GetString("EditBizForm.Header");
			lblFormDisplayName.Text = ResMan.GetString("EditBizForm.FormDisplayName");
			lblFormName.Text = ResMan.GetString("EditBizForm.FormName");
			lblFormTableName.Text = ResMan.GetString("EditBizForm.FormTableName");
			lblFormSendData.Text = ResMan.GetString("EditBizForm.FormSendData");
			lblFormSendFromEmail.Text = ResMan.GetString("EditBizForm.FormSendFromEmail");
			lblFormSendToEmail.Text = ResMan.GetString("EditBizForm.FormSendToEmail");
			lblFormAction.Text = ResMan.GetString("EditBizForm.FormAction");					
			lblFormDisplayText.Text = ResMan.GetString("EditBizForm.FormDisplayText");
			lblFormRedirectToUrl.Text = ResMan.GetString("EditBizForm.FormRedirectToUrl");
			lblFormClearAfterSave.Text = ResMan.GetString("EditBizForm.FormClearAfterSave");
			lblFormNoAction.Text = ResMan.GetString("EditBizForm.FormNoAction");

			btnOK.Text = ResMan.GetString("EditBizForm.OK");
			btnCancel.Text = ResMan.GetString("EditBizForm.Cancel");
			btnAddField.Text = ResMan.GetString("EditBizForm.AddField");

			// Fill data for existing form
			if (!(this.Page.IsPostBack) & !(FormID == 0))
			{				
				GeneralConnection generalConnection = new GeneralConnection(Functions.GetConnectionString());			
				DataClass form = new DataClass("CMS.BizForm", FormID, generalConnection);

				this.txtFormDisplayName.Text = Convert.ToString(form.GetValue("FormDisplayName"));
				this.txtFormName.Text = Convert.ToString(form.GetValue("FormName"));
				this.txtFormTableName.Text = Convert.ToString(form.GetValue("FormTableName"));

				String sendFromEmail = Convert.ToString(form.GetValue("FormSendFromEmail"));
				String sendToEmail = Convert.ToString(form.GetValue("FormSendToEmail"));

				// Sending is on when either e-mail column holds a value; btnOK_Click stores both
				// as null when sending is off.
				bool formSendData = form.GetValue("FormSendFromEmail") != null || form.GetValue("FormSendToEmail") != null;

				if (formSendData)
				{
					this.txtFormSendFromEmail.Text = sendFromEmail;
					this.txtFormSendToEmail.Text = sendToEmail;
				}

				chkFormSendData.Checked = formSendData;

				// The radios are derived from the stored columns: stored text selects action 1, a
				// stored URL action 2, FormClearAfterSave true action 3, and none of these action
				// 4. btnOK_Click stores null for the text and URL of actions not chosen and false
				// for clear-after-save unless it is chosen, so a record saved by this page sets at
				// most one of them.
				radFormAction1.Checked = (form.GetValue("FormDisplayText") != null);
				radFormAction2.Checked = (form.GetValue("FormRedirectToUrl") != null);
				radFormAction3.Checked = Convert.ToBoolean(form.GetValue("FormClearAfterSave"));
				radFormAction4.Checked = !(radFormAction1.Checked | radFormAction2.Checked | radFormAction3.Checked);

				this.txtFormDisplayText.Text = Convert.ToString(form.GetValue("FormDisplayText"));
				this.txtFormRedirectToUrl.Text = Convert.ToString(form.GetValue("FormRedirectToUrl"));

				// Name and table name of an existing bizform can't be changed
				txtFormName.Enabled = false;
				txtFormTableName.Enabled = false;

				// The designer receives the form's ID, name and table name only on this first
				// request.
				BizFormDesigner1.FormID = FormID;
				BizFormDesigner1.FormName = Convert.ToString(form.GetValue("FormName"));
				BizFormDesigner1.TableName = Convert.ToString(form.GetValue("FormTableName"));
			}

			// Print insert info
			if (FormID != 0)
			{
				// The insert hint is formatted with the form name held by the designer.
				lblInsertInfo.Text = String.Format(ResMan.GetString("EditBizForm.InsertInfo"), BizFormDesigner1.FormName);				
				plcInsertInfo.Visible = true;
			}
			else
			{
				plcInsertInfo.Visible = false;
			}
		}

		private void btnAddField_Click(object sender, System.EventArgs e)
		{
			// Emits a script that calls the client-side EditField with this form's ID and an empty
			// second argument when the page renders, e.g. EditField(12, '').
			ltlScript.Text = "<script language=\"javascript\">";
			ltlScript.Text += " EditField(" + FormID + ", ''); ";
			ltlScript.Text += "</script>";
		}

		private void btnCancel_Click(object sender, System.EventArgs e)
		{
			// Emits a script that calls the client-side GoBack when the page renders.
			ltlScript.Text = "<script language=\"javascript\">";
			ltlScript.Text += " GoBack(); ";
			ltlScript.Text += "</script>";
		}

		private void btnOK_Click(object sender, System.EventArgs e)
		{						
			// ValidateForm returns null when every check passes, and result + "" turns that null
			// into "" for the comparison.
			string result = ValidateForm();

			if (result + "" == "")
			{
				// Values are trimmed in the text boxes themselves, so the saved values match what
				// the page shows after the postback.
				txtFormName.Text = txtFormName.Text.Trim();
				txtFormDisplayName.Text = txtFormDisplayName.Text.Trim();
				txtFormTableName.Text = txtFormTableName.Text.Trim();
				txtFormSendFromEmail.Text = txtFormSendFromEmail.Text.Trim();
				txtFormSendToEmail.Text = txtFormSendToEmail.Text.Trim();
				txtFormDisplayText.Text = txtFormDisplayText.Text.Trim();
				txtFormRedirectToUrl.Text = txtFormRedirectToUrl.Text.Trim();

				FormActionEnum formAction = GetFormAction();

				// The text or URL of an action that is not selected, and both addresses when
				// sending is off, are cleared here so that RemoveEmptyValue stores them as null.
				if(formAction != FormActionEnum.DisplayText)
				{
					txtFormDisplayText.Text = null;
				}

				if(formAction != FormActionEnum.RedirectToUrl)
				{
					txtFormRedirectToUrl.Text = null;
				}

				if(!chkFormSendData.Checked)
				{
					txtFormSendFromEmail.Text = null;
					txtFormSendToEmail.Text = null;
				}
				
				GeneralConnection generalConnection = null;
				DataClass form = null;

				// New bizform
				if (FormID == 0)
				{
					// The table must exist before CreateFormFiles reads its schema, and the record
					// is inserted only after both steps succeed. A failure in either step shows
					// the error and returns without inserting.
					try
					{
						CreateFormTable(txtFormTableName.Text);
					}
					catch(Exception ex)
					{
						lblError.Text = ResMan.GetString("EditBizForm.ErrorCreateTable") + " " + ex.Message;
						lblError.Visible = true;
						return;
					}

					try
					{
						CreateFormFiles(txtFormName.Text, txtFormTableName.Text);
					}
					catch(Exception ex)
					{
						lblError.Text = ResMan.GetString("EditBizForm.ErrorCreateFiles") + " " + ex.Message;
						lblError.Visible = true;
						return;
					}

					generalConnection = new GeneralConnection(Functions.GetConnectionString());			
					form = new DataClass("CMS.BizForm", generalConnection);
					
					form.SetValue("FormDisplayName", txtFormDisplayName.Text);
					form.SetValue("FormName", txtFormName.Text);
					form.SetValue("FormSendToEmail", RemoveEmptyValue(txtFormSendToEmail.Text));
					form.SetValue("FormSendFromEmail", RemoveEmptyValue(txtFormSendFromEmail.Text));
					form.SetValue("FormTableName", txtFormTableName.Text);
					// A new form starts with FormItems set to 0.
					form.SetValue("FormItems", 0);
					form.SetValue("FormRedirectToUrl", RemoveEmptyValue(txtFormRedirectToUrl.Text));
					form.SetValue("FormDisplayText", RemoveEmptyValue(txtFormDisplayText.Text));
					form.SetValue("FormClearAfterSave", formAction == FormActionEnum.ClearAfterSave);
					form.Insert();
									
					// Closes the connection used by the record before redirecting.
					generalConnection.DataConnection.Close();
										
					// The ID read back from the inserted record builds the redirect, e.g. 12 gives
					// EditBizForm.aspx?id=12&newForm=1, which reopens this page in edit mode with
					// the new-form notice.
					Response.Redirect("EditBizForm.aspx?id=" + Convert.ToString(form.GetValue("FormID")) + "&newForm=1");
				}
				else
				{
					generalConnection = new GeneralConnection(Functions.GetConnectionString());			
					// FormName and FormTableName are not written on update, matching the disabled
					// text boxes, so the table and files stay as they were created.
					form = new DataClass("CMS.BizForm", FormID, generalConnection);
					
					form.SetValue("FormDisplayName", txtFormDisplayName.Text);
					form.SetValue("FormSendToEmail", RemoveEmptyValue(txtFormSendToEmail.Text));
					form.SetValue("FormSendFromEmail", RemoveEmptyValue(txtFormSendFromEmail.Text));
					form.SetValue("FormRedirectToUrl", RemoveEmptyValue(txtFormRedirectToUrl.Text));
					form.SetValue("FormDisplayText", RemoveEmptyValue(txtFormDisplayText.Text));
					form.SetValue("FormClearAfterSave", formAction == FormActionEnum.ClearAfterSave);
					form.Update();
					
					generalConnection.DataConnection.Close();
					
					lblInfo.Text = ResMan.GetString("EditBizForm.ChangesSaved");
					this.lblInfo.Visible = true;
				}
			}
			else
			{
				lblError.Text = result;
				this.lblError.Visible = true;
			}
		}

		/// <summary>
		/// Builds the form's metadata files from the table that already exists. The SELECT TOP 1 on
		/// the bracket-quoted table is used only through FillSchema, which reads column definitions
		/// without filling rows. The schema is saved as schema.config, the table name is stored as
		/// the tablename setting of class BizForms.&lt;formName&gt;, and the form XML generated for
		/// that class is saved as Forms\default.config with the ItemID field set invisible, e.g.
		/// form Contact writes under &lt;metadata path&gt;\BizForms\Contact.
		/// </summary>
		private static void CreateFormFiles(string formName, string tableName)
		{			
			string filesPath = Functions.GetMetadataPath() + @"\BizForms\" + formName;
			string classFullName = "BizForms." + formName;

			// Ensure the folder of the form files
			Functions.EnsureDiskPath(filesPath + @"\Forms\default.config", Functions.GetMetadataPath());

			SqlConnection con = new SqlConnection(Functions.GetConnectionString());
			SqlDataAdapter da = new SqlDataAdapter("SELECT TOP 1 * FROM [" + tableName.Replace("]", "]]") + "]", con);
			DataSet ds = new DataSet();

			// Get data schema
			da.FillSchema(ds, SchemaType.Mapped, tableName);			
			string xmlSchema = ds.GetXmlSchema() + "";

			// Change the encoding declaration
			xmlSchema = xmlSchema.Replace("utf-16", "utf-8");
			
			// Save schema into schema.config file
			XmlDocument xmlDoc = new XmlDocument();
			// The schema string from GetXmlSchema declares utf-16; after the replacement the
			// declaration says utf-8, and XmlDocument.Save to a file path writes in the declared
			// encoding.
			xmlDoc.LoadXml(xmlSchema);
			xmlDoc.Save(filesPath + @"\schema.config");

			// Save table name into form file
			MetadataProvider.SetSettingsValue(classFullName, "tablename", tableName);

			// Generate a form from the schema
			xmlDoc = MetadataProvider.GetFormXMLFromSchema(classFullName);

			// Select ItemID element and make it not visible
			XmlNode itemIDElem = xmlDoc.SelectSingleNode("/form/field[@column='ItemID']");
			// SelectSingleNode returns null when no field has column ItemID, and the indexer
			// returns null when that field has no visible attribute; either case throws here, so
			// CreateFormFiles fails and btnOK_Click shows the error.
			itemIDElem.Attributes["visible"].Value = "false";
			
			xmlDoc.Save(filesPath + @"\Forms\default.config");
		}

		/// <summary>
		/// Creates the form table with a single ItemID int identity column, seed 1 and step 1, as
		/// its clustered primary key named PK_&lt;table&gt;. A non-empty CMSDBObjectOwner app
		/// setting is trimmed and used as the owner prefix, e.g. owner dbo and table Contact give
		/// CREATE TABLE [dbo].[Contact] ... CONSTRAINT [PK_Contact]. Any ] in the table name is
		/// doubled so it stays one bracketed identifier.
		/// </summary>
		private static void CreateFormTable(string tableName)
		{
			string sql = null;
			string owner = "";
            
			if (ConfigurationSettings.AppSettings["CMSDBObjectOwner"] + "" != "")
			{
				owner = "[" + ConfigurationSettings.AppSettings["CMSDBObjectOwner"].Trim() + "].";
			}

			sql = " CREATE TABLE " + owner + "[" + tableName.Replace("]", "]]") + "] ([ItemID] [int] IDENTITY (1, 1) NOT NULL, ";

			// Put together sql for creating table
			sql += " CONSTRAINT [PK_" + tableName.Replace("]", "]]") + "] PRIMARY KEY CLUSTERED ([ItemID])) ";
						
			GeneralConnection generalConnection = new GeneralConnection(Functions.GetConnectionString());			
			generalConnection.DataConnection.ExecuteQuery(sql, null, MetadataQueryTypeEnum.SQLQuery);
		}

		private enum FormActionEnum { DisplayText, RedirectToUrl, ClearAfterSave, NoAction }

		/// <summary>
		/// Returns the action of the first checked radio in the order 1 to 4; with none checked it
		/// falls back to DisplayText.
		/// </summary>
		private FormActionEnum GetFormAction()
		{
			if (radFormAction1.Checked)
			{
				return FormActionEnum.DisplayText;
			}
			
			if (radFormAction2.Checked)
			{
				return FormActionEnum.RedirectToUrl;
			}
			
			if (radFormAction3.Checked)
			{
				return FormActionEnum.ClearAfterSave;
			}
			
			if (radFormAction4.Checked)
			{
				return FormActionEnum.NoAction;
			}			

			return FormActionEnum.DisplayText;
		}

		// Checks if the string is email form
		private static bool IsEmail(string value)
		{
			if(value + "" == "")
			{
				return false;
			}

			// Regular expression pattern for validation email
			string pattern = @"^[a-zA-Z0-9]([_\.\-]?[a-zA-Z0-9]+)*@[a-zA-Z0-9]([\.\-]?[a-zA-Z0-9]+)*\.[a-zA-Z]{2,6}$";
			Regex regex = new Regex(pattern);

			// Validate email
			bool result = regex.IsMatch(value);

			return result;
		}

		// Returns null for empty string
		private static string RemoveEmptyValue(string value)
		{
			// Null and "" both give null, so empty inputs are stored as database nulls; whitespace
			// is kept, which is why btnOK_Click trims before calling this.
			if(value + "" != "")
			{
				return value;
			}

			return null;
		}
		
		/// <summary>
		/// Validates the form content before saving
		/// </summary>
		private string ValidateForm()
		{		
			GeneralConnection generalConnection = null;
			int i = 0;
			// result starts as null and each failed check appends its message plus a space;
			// appending to null just yields the message, so null is returned when everything
			// passes.
			string result = null;
			string txtName = txtFormName.Text.Trim();
			string txtDisplayName = txtFormDisplayName.Text.Trim();
			string txtTableName = txtFormTableName.Text.Trim();

			FormActionEnum action = GetFormAction();
			string displayText = txtFormDisplayText.Text.Trim();
			string redirectUrl = txtFormRedirectToUrl.Text.Trim();
			
			if (txtDisplayName + "" == "")
			{
				result += ResMan.GetString("EditBizForm.ErrorEmptyDisplayName") + " ";
			}

			// New BizForm
			if (FormID == 0)
			{
				if (txtName + "" == "")
				{
					result += ResMan.GetString("EditBizForm.ErrorEmptyFormName") + " ";
				}

				if (txtTableName + "" == "")
				{
					result += ResMan.GetString("EditBizForm.ErrorEmptyTableName") + " ";
				}					

				// Check for invalid characters in the BizForm name
				if (txtName != null)
				{
					if (txtName.IndexOf('.') >= 0)
					{
						result += ResMan.GetString("EditBizForm.ErrorPointInFormName") + " ";
					}

					if (txtName.IndexOf(' ') >= 0)
					{
						result += ResMan.GetString("EditBizForm.ErrorSpaceInFormName") + " ";
					}
				}

				// Check for invalid characters in the physical table name
				string notAllowedChars = ".,;'`:/\\*|?\"&%$!-+=()[]{} ";
				
				if (txtTableName != null)
				{
					// The first forbidden character found adds one message listing the whole set
					// and stops the loop, e.g. my-table stops at '-'.
					for (i = 0; i <= notAllowedChars.Length-1; i++)
					{
						if (txtTableName.IndexOf(notAllowedChars[i]) >= 0)
						{
							result += ResMan.GetString("EditBizForm.ErrorTableNameInvalidCharacter") + notAllowedChars + ". ";
							break;
						}
					}
				}


				// Ensure unique form
				generalConnection = new GeneralConnection(Functions.GetConnectionString());			
				
				DataSet formDS = null;
				string[,] pars = new string[1,3];
				pars[0,0] = "@FormName";				
				pars[0,1] = txtName;
				
				formDS = generalConnection.ExecuteQuery("CMS.BizForm.SelectByFormName", pars);

				if (formDS.Tables[0].Rows.Count > 0)
				{
					result += ResMan.GetString("EditBizForm.ErrorExistingFormName") + " ";
				}

				// Ensure unique table name
				DataSet tableDS = null;
				string[,] pars2 = new string[1,3];
				pars2[0,0] = "@FormTableName";				
				pars2[0,1] = txtTableName;
				
				tableDS = generalConnection.ExecuteQuery("CMS.BizForm.SelectByTableName", pars2);

				if (tableDS.Tables[0].Rows.Count > 0)
				{
					result += ResMan.GetString("EditBizForm.ErrorExistingTableName") + " ";
				}
				
				generalConnection.DataConnection.Close();
			}
			else
			{
				// Control correct FormID
				generalConnection = new GeneralConnection(Functions.GetConnectionString());			
				DataClass form = new DataClass("CMS.BizForm", FormID, generalConnection);
				if (form.IsEmpty())
				{
					result += ResMan.GetString("EditBizForm.ErrorInvalidBizForm") + " ";
				}
				generalConnection.DataConnection.Close();
			}

			// The action and e-mail checks apply to both new and existing forms; the e-mail fields
			// are only tested for being blank.
			if ((action == FormActionEnum.DisplayText) && (displayText +"" == "")) 
			{
				result += ResMan.GetString("EditBizForm.ErrorEmptyDisplayText") + " ";
			}

			if ((action == FormActionEnum.RedirectToUrl) && (redirectUrl +"" == "")) 
			{
				result += ResMan.GetString("EditBizForm.ErrorEmptyRedirectUrl") + " ";
			}

			if (chkFormSendData.Checked && (txtFormSendFromEmail.Text.Trim() == ""))
			{
				result += ResMan.GetString("EditBizForm.ErrorSendFromEmail") + " ";
			}

			if (chkFormSendData.Checked && (txtFormSendToEmail.Text.Trim() == ""))
			{
				result += ResMan.GetString("EditBizForm.ErrorSendToEmail") + " ";
			}

			return result;
		}
	} 
}
