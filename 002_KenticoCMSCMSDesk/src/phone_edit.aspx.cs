/*
 * Serves the form that creates or edits a phone node with text, numeric, yes/no and photo fields.
 * Page_Load stores the action and path in ViewState on the first request and, for an edit, fills
 * the controls and points the image at the stored photo. btnOK_Click checks rights and validates
 * every field and the upload name before any write, saves the node, then, if a file was posted,
 * writes it under the files folder at a path built from the parent node's path and records that
 * path with a second Update. IsImageFileName and GetUploadFileName reduce and test the posted file
 * name.
 */
namespace Kentico.CMS.CMSDesk {
	using System;
	using System.Data;
	using System.Drawing;
	using System.Web;
	using System.Web.UI.WebControls;
	using System.Web.UI.HtmlControls;
	using FreeTextBoxControls;
	using System.IO;
	using Microsoft.VisualBasic;
	using Kentico.CMS.TreeEngine;
	using TreeNode = Kentico.CMS.TreeEngine.TreeNode;
	using System.Configuration;

	/// <summary>
	///		Summary description for Phone_Edit.
	/// </summary>
	public class Phone_Edit : System.Web.UI.Page {
		protected System.Web.UI.WebControls.Label lblHeader, lblInfo, lblError, lblPhoneName, lblPhoneMainPoints, lblPhoneDescription, lblPhonePhotoPath, lblPhoneWeight, lblPhoneStandByHours, lblPhoneTalkTimeHours, lblPhoneHasCamera, lblPhoneHasGPRS, lblPhoneHasBlootooth;
		protected System.Web.UI.WebControls.Button btnOK;
		protected System.Web.UI.WebControls.Literal ltlScript;
		protected System.Web.UI.WebControls.CheckBox chkPhoneHasCamera, chkPhoneHasGPRS, chkPhoneHasBluetooth;
		protected System.Web.UI.WebControls.TextBox txtPhoneName;
		[System.CLSCompliantAttribute(false)]
		protected FreeTextBox txtPhoneMainPoints;
		[System.CLSCompliantAttribute(false)]
		protected FreeTextBox txtPhoneDescription;
		protected System.Web.UI.WebControls.TextBox txtPhoneWeight;
		protected System.Web.UI.WebControls.TextBox txtPhoneStandByHours;
		protected System.Web.UI.WebControls.TextBox txtPhoneTalkTimeHours;
		/// <summary>
		/// File input whose posted file becomes the phone photo; its name is cut down by
		/// GetUploadFileName before use.
		/// </summary>
		protected System.Web.UI.HtmlControls.HtmlInputFile upload;
		protected System.Web.UI.WebControls.Image imgPhonePhoto;
		protected System.Web.UI.WebControls.Label lblPhonePrice;
		protected System.Web.UI.WebControls.TextBox txtPhonePrice;

		/// <summary>
		/// Read access is checked on every request against the query-string idpath; this form sets
		/// no label text from resource strings.
		/// </summary>
		private void Page_Load(System.Object sender, System.EventArgs e) {
			TreeProvider tree = null;
			TreeNode node = null;

			// Check permissions
			if (!(
				Functions.IsAuthorizedPerNode("" + Request.QueryString["idpath"], TreePathTypeEnum.ExactPath, NodePermissionsEnum.Read) || 
				Functions.IsAuthorizedPerResource("CMS.Content", "Read")
			)) {
				Functions.RedirectToAccessDenied("" + Request.QueryString["idpath"], "Read");
				return;
			}
			
			this.lblError.Text = "";
			this.ltlScript.Text = "";
			this.lblInfo.Text = "";
			if (!this.Page.IsPostBack) {
				// Trimmed and lower-cased; only "insert" and "edit" are tested, and any other
				// value is saved through the modify branch.
				this.ViewState["action"] = Strings.LCase(Strings.Trim("" + Request.QueryString["action"] + ""));
				this.ViewState["IDPath"] = "" + Request.QueryString["idpath"];

				if (Convert.ToString(this.ViewState["action"]) == "edit") {
					tree = Functions.GetTreeProvider();
					node = tree.SelectSingleNode(Convert.ToString(this.ViewState["IDPath"]), TreePathTypeEnum.ExactPath);

					if (node != null) {
						this.txtPhoneName.Text = "" + Convert.ToString(node.GetValue("PhoneName")) + "";
						this.txtPhoneMainPoints.Text = "" + Convert.ToString(node.GetValue("PhoneMainPoints")) + "";
						this.txtPhoneWeight.Text = "" + Convert.ToString(node.GetValue("PhoneWeight")) + "";
						this.txtPhoneStandByHours.Text = "" + Convert.ToString(node.GetValue("PhoneStandByHours")) + "";
						this.txtPhoneTalkTimeHours.Text = "" + Convert.ToString(node.GetValue("PhoneTalkTimeHours")) + "";
						this.txtPhonePrice.Text = "" + Convert.ToString(node.GetValue("PhonePrice")) + "";
						this.txtPhoneDescription.Text = "" + Convert.ToString(node.GetValue("PhoneDescription")) + "";

						if (Convert.ToString(node.GetValue("PhoneHasCamera")) != null) {
							this.chkPhoneHasCamera.Checked = Convert.ToBoolean(node.GetValue("PhoneHasCamera"));
						} else {
							this.chkPhoneHasCamera.Checked = false;
						}

						// A null flag leaves the box unchecked; otherwise the stored value is
						// converted to a boolean.
						if (node.GetValue("PhoneHasGPRS") != null) {
							this.chkPhoneHasGPRS.Checked = Convert.ToBoolean(node.GetValue("PhoneHasGPRS"));
						} else {
							this.chkPhoneHasGPRS.Checked = false;
						}

						if (node.GetValue("PhoneHasBluetooth") != null) {
							this.chkPhoneHasBluetooth.Checked = Convert.ToBoolean(node.GetValue("PhoneHasBluetooth"));
						} else {
							this.chkPhoneHasBluetooth.Checked = false;
						}

						if (("" + Convert.ToString(node.GetValue("PhonePhotoPath")) + "") != "") {
							// The image URL is the CMSFilesFolder app setting, a slash and the
							// stored photo path; with no stored path the image URL is left
							// unchanged.
							this.imgPhonePhoto.ImageUrl = ConfigurationSettings.AppSettings["CMSFilesFolder"] + "/" + Convert.ToString(node.GetValue("PhonePhotoPath"));
						}
					}
				}
			}
		}

		private void btnOK_Click(object sender, System.EventArgs e) {
			// Starts empty; each failed check appends its message, so all problems show at once.
			string ErrorMessage = "";

			TreeProvider tree = null;
			TreeNode node = null;
			 
			string File = null;
			string RelURL = null;
			string FileName = null;
			
			#region "Security"

			// Insert needs Create on the MobileStore.Phone class; every other action needs Modify
			// on the stored node, and the CMS.Content right passes either check.
			if (Convert.ToString(this.ViewState["action"]) == "insert") {
				// Check permissions
				if (
					!(Functions.IsAuthorizedPerClass("MobileStore.Phone", "Create") || 
					Functions.IsAuthorizedPerResource("CMS.Content", "Create"))
				) {
					Functions.RedirectToAccessDenied(Convert.ToString(this.ViewState["IDPath"]), "Create");
					return;
				}
			} else {
				// Check permissions
				if (
					!(Functions.IsAuthorizedPerNode(Convert.ToString(this.ViewState["IDPath"]), TreePathTypeEnum.ExactPath, NodePermissionsEnum.Modify) || 
					Functions.IsAuthorizedPerResource("CMS.Content", "Modify"))
				) {
					Functions.RedirectToAccessDenied(Convert.ToString(this.ViewState["IDPath"]), "Modify");
					return;
				}
			}

			#endregion
			
			// Check input data
			if (("" + this.txtPhoneName.Text.Trim() + "" == "")) {
				ErrorMessage += "Please enter some phone name.";
			}
			
			// PhoneWeight
			try {
				// Parsed only as a test; empty or non-numeric text throws and adds a message. The
				// same text is parsed again when the node is filled.
				double.Parse(this.txtPhoneWeight.Text);
			} catch (Exception) {
				ErrorMessage += "Please enter a numeric value in the \"Phone Weight\" field.";
			}

			// PhoneStandByHours
			try {
				int.Parse(this.txtPhoneStandByHours.Text);
			} catch (Exception) {
				ErrorMessage += "Please enter an integer value in the \"Phone Stand-By Hours\" field.";
			}

			// PhoneTalkTimeHours
			try {
				int.Parse(this.txtPhoneTalkTimeHours.Text);
			} catch (Exception) {
				ErrorMessage += "Please enter an integer value in the \"Phone Talk Time Hours\" field.";
			}

			// PhonePrice
			try {
				double.Parse(this.txtPhonePrice.Text);
			} catch (Exception) {
				ErrorMessage += "Please enter a numeric value in the \"Phone Price\" field.";
			}

			// PhonePhotoPath
			FileName = this.upload.PostedFile == null ? "" : GetUploadFileName(this.upload.PostedFile.FileName);
			// With no posted file the name is empty and the check is skipped; a name like
			// dir\a.JPG reduces to a.JPG and passes, since the extension test ignores case.
			if (FileName != "" && !IsImageFileName(FileName)) {
				ErrorMessage += "Please upload an image file (jpg, jpeg, gif, png or bmp) as the phone photo.";
			}

			// Error detected
			if (("" + ErrorMessage + "") != "") {
				this.lblError.Text = ErrorMessage;
				return;
			}

			// Reached only when every field parsed above, so the Parse calls below run on text
			// already shown to parse.
			tree = Functions.GetTreeProvider();
			tree.Connection.DataConnection.Open();

			// Update data
			if (Convert.ToString(this.ViewState["action"]) == "insert") {
				node = new TreeNode("MobileStore.Phone", tree);
			} else {
				node = tree.SelectSingleNode(Convert.ToString(this.ViewState["IDPath"]), TreePathTypeEnum.ExactPath);
			}

			// Multilanguage support - set NodeAlias, same with default culture version
			if (Functions.UseMultilingualSupport() && "" + Request.QueryString["defaultcultureidpath"] != "") {
				node.SetValue("NodeAlias", (object)Convert.ToString(tree.SelectSingleNode(Request.QueryString["defaultcultureidpath"], TreePathTypeEnum.ExactPath).GetValue("NodeAlias")));
			}
			node.SetValue("PhoneName", (object)this.txtPhoneName.Text);
			node.SetValue("NodeName", (object)this.txtPhoneName.Text);
			node.SetValue("PhoneMainPoints", (object)this.txtPhoneMainPoints.Text);
			node.SetValue("PhoneWeight", (object)double.Parse(this.txtPhoneWeight.Text));
			node.SetValue("PhoneStandByHours", (object)int.Parse(this.txtPhoneStandByHours.Text));
			node.SetValue("PhoneTalkTimeHours", (object)int.Parse(this.txtPhoneTalkTimeHours.Text));
			node.SetValue("PhoneDescription", (object)this.txtPhoneDescription.Text);
			node.SetValue("PhoneHasCamera", (object)this.chkPhoneHasCamera.Checked);
			node.SetValue("PhoneHasGPRS", (object)this.chkPhoneHasGPRS.Checked);
			node.SetValue("PhoneHasBluetooth", (object)this.chkPhoneHasBluetooth.Checked);
			node.SetValue("PhonePrice", (object)double.Parse(this.txtPhonePrice.Text));
			
			if (Convert.ToString(this.ViewState["action"]) == "insert") {
				// On insert the stored IDPath names the parent the new node goes under.
				node.Insert(Convert.ToString(this.ViewState["IDPath"]), TreePathTypeEnum.ExactPath);
			} else {
				node.Update();
			}

			// The name is derived again after the save; a non-image name was already rejected
			// above, so only an image name or "" arrives here.
			FileName = GetUploadFileName("" + this.upload.PostedFile.FileName + "");

			if (FileName != "") {
				// The relative path is the parent node's path plus the file name with one slash
				// between: parent "/" gives "/a.jpg", parent "/phones" gives "/phones/a.jpg". The
				// disk path is GetFilesPath plus that path with every '/' turned into '\'.
				if (node.GetParentPath(TreePathTypeEnum.ParentPath) == "/") {
					RelURL = node.GetParentPath(TreePathTypeEnum.ParentPath) + FileName;
				} else {
					RelURL = node.GetParentPath(TreePathTypeEnum.ParentPath) + "/" + FileName;
				}
				
				// Save file 
				File = Functions.GetFilesPath() + Strings.Replace(RelURL, "/", "\\", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary);

				// The second Update writes the photo path, which is only built after the first
				// save has run.
				node.SetValue("PhonePhotoPath", (object)RelURL);
				node.Update();

				// The connection is closed in both branches; here it happens before the file is
				// written to disk.
				tree.Connection.DataConnection.Close();

				// EnsureDiskPath gets the target file and the files root before SaveAs writes the
				// upload there.
				Functions.EnsureDiskPath(File, Functions.GetFilesPath());
				this.upload.PostedFile.SaveAs(File);

				// Update photo
				this.imgPhonePhoto.ImageUrl = ConfigurationSettings.AppSettings["CMSFilesFolder"] + Convert.ToString(node.GetValue("PhonePhotoPath"));
			} else {
				tree.Connection.DataConnection.Close();
			}

			// Update GUI
			this.lblInfo.Text = "The changes were saved.";

			this.ltlScript.Text = "<" + "script language=\"javascript\">";

			if (Convert.ToString(this.ViewState["action"]) == "insert") {
				// After an insert RefreshAfterInsert gets the new node's path and the parent path;
				// after an edit the selected node is reloaded.
				this.ltlScript.Text += (" parent.frames['header'].RefreshAfterInsert('" + Convert.ToString(node.GetValue("idpath")) + "', '" + Convert.ToString(this.ViewState["IDPath"]) + "'); ");
			} else {
				this.ltlScript.Text += (" parent.frames['header'].ReloadSelectedNode(); ");
			}
            
			this.ltlScript.Text += ("</" + "script>");
			
			// Switching to edit with the new node's path keeps later OK clicks from inserting
			// again.
			if (Convert.ToString(this.ViewState["action"]) == "insert") {
				this.ViewState["action"] = "edit";
				this.ViewState["IDPath"] = node.GetValue("IDPath");
			}
		}

		/// <summary>
		/// Compares the lower-cased extension, dot included, with five image types; a name without
		/// an extension yields "" and fails.
		/// </summary>
		private static bool IsImageFileName(string name) {
			string ext = Path.GetExtension(name).ToLower();
			return ext == ".jpg" || ext == ".jpeg" || ext == ".gif" || ext == ".png" || ext == ".bmp";
		}

		/// <summary>
		/// Keeps the text after the last '\', '/' or ':', so a client path like dir\a.jpg becomes
		/// a.jpg; with none of them LastIndexOfAny gives -1 and the whole name stays. A result that
		/// is empty or only dots and spaces, such as "..", returns "".
		/// </summary>
		private static string GetUploadFileName(string postedName) {
			string name = postedName.Substring(postedName.LastIndexOfAny(new char[] {'\\', '/', ':'}) + 1);
			if (name.Trim('.', ' ') == "") {
				return "";
			}
			return name;
		}

		#region Web Form Designer generated code
		/// <summary>
		/// Wires Load and the OK click before base.OnInit; this form has no cancel handler.
		/// </summary>
		override protected void OnInit(EventArgs e) {
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
			base.OnInit(e);
		}
		
		/// <summary>
		///		Required method for Designer support - do not modify
		///		the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent() {    
			this.Load += new System.EventHandler(this.Page_Load);
			this.btnOK.Click += new System.EventHandler(this.btnOK_Click);

		}
		#endregion
	}
}
