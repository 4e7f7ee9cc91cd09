/*
 * Links a content tree node to a commerce product record and lets an editor create, update or
 * unlink that product. Page_Load finds the node from the "idpath" query string. When multilingual
 * support is on, it switches to the culture version, and it checks Read permission. On the first
 * request it fills the form from the linked Product, or from defaults when none is linked.
 * btnOK_Click repeats the node lookup, validates with IsValid, then updates or inserts the product
 * inside one transaction on a GeneralConnection that the node's TreeProvider also uses.
 * SetEditMode runs on every load and enables the inputs only while chkProduct is checked.
 */
namespace Kentico.CMS.CMSDesk {
	using Kentico.Commerce;
	using Kentico.CMS.TreeEngine;
	using Kentico.CMS.DataEngine;
	using Microsoft.VisualBasic;
	using System;
	using System.Data;
	using System.Data.SqlClient;
	using System.Diagnostics;
	using System.Text;
	using System.Web;
	using System.Web.UI;
	using System.Web.UI.HtmlControls;
	using System.Web.UI.WebControls;
	using TreeNode = Kentico.CMS.TreeEngine.TreeNode;

	/// <summary>
	///		Summary description for Products.
	/// </summary>
	public class Products : System.Web.UI.Page {
		protected Label lblHeader;
		protected Label lblInfo;
		protected Label lblError;

		/// <summary>
		/// Its checked state decides whether the node should be linked to a product; it drives
		/// SetEditMode and, on save, whether the link is kept, removed or created.
		/// </summary>
		protected CheckBox chkProduct;
		protected Label lblProductName;
		protected TextBox txtProductName;
		protected Label lblProductPrice;
		protected TextBox txtProductPrice;
		protected Label lblProductCode;
		protected TextBox txtProductCode;
		protected Label lblProductVatRate;
		protected TextBox txtProductVatRate;
		protected Label lblProductIsActive;
		protected CheckBox chkProductIsActive;
		protected Button btnOK;
		protected Literal ltlScript;
		#pragma warning disable 169
		private object designerPlaceholderDeclaration;
		#pragma warning restore 169
		protected Label lblProductID;
		/// <summary>
		/// Shows the linked ProductID; it is cleared when the product is unlinked.
		/// </summary>
		protected Label lblProductIDValue;

		#region "Web Form Designer generated code"
		/// <summary>
		/// Attaches the Load and button Click handlers; OnInit calls it so both are attached before
		/// Load fires.
		/// </summary>
		[System.Diagnostics.DebuggerStepThrough()]
		private void InitializeComponent() {    
			this.Load += new System.EventHandler(this.Page_Load);
			this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
		}

		private void Page_Init(object sender, System.EventArgs e) {
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
		}
		#endregion
		
		private void Page_Load(object sender, System.EventArgs e) {
			// Get parameters from query string
			string aliasPath = "" + Request.QueryString["idpath"];
			// Prefixing "" turns a missing parameter into an empty string, so the later != ""
			// tests cover both absent and blank values.
			string culture = "" + Request.QueryString["culture"];

			// Initialize labels
			this.lblHeader.Text = ResMan.GetString("ContentProducts.Header");
			this.chkProduct.Text = ResMan.GetString("ContentProducts.RepresentsProduct");
			this.lblProductID.Text = ResMan.GetString("ContentProducts.ProductID");
			this.lblProductName.Text = ResMan.GetString("ContentProducts.ProductName");
			this.lblProductPrice.Text = ResMan.GetString("ContentProducts.ProductPrice");
			this.lblProductCode.Text = ResMan.GetString("ContentProducts.ProductCode");
			this.lblProductVatRate.Text = ResMan.GetString("ContentProducts.ProductVatRate");
			this.lblProductIsActive.Text = ResMan.GetString("ContentProducts.ProductIsActive");
			this.btnOK.Text = ResMan.GetString("ContentProducts.OK");
			this.lblInfo.Text = "";
			this.lblError.Text = "";
			this.ltlScript.Text = "";

			// The form is filled only on the first request; on postback the inputs keep what the
			// user posted.
			if (!this.Page.IsPostBack) {
				// Get current product data
				TreeProvider tree = Functions.GetTreeProvider();
				TreeNode node = tree.SelectSingleNode(aliasPath, TreePathTypeEnum.Explicit);

				// Check if the culture version selected in the tree has already been created
				if (Functions.UseMultilingualSupport() & ("" + culture != "")) {
					string cultureAlias = Convert.ToString(node.GetValue("AliasPath"));
					// Builds the culture version's path by putting "/" and the culture code in
					// front of the culture-free alias path, e.g. culture de-de gives "/de-de"
					// followed by that path.
					node = tree.SelectSingleNode("/" + culture + Functions.RemoveCultureFromAliasPath(cultureAlias), TreePathTypeEnum.Single);
					if (node == null) {
						// The original idpath, the alias path and the culture are passed on so
						// NewCultureVersion.aspx can create the missing version.
						Response.Redirect("NewCultureVersion.aspx?idpath=" + aliasPath + "&aliaspath=" + cultureAlias + "&culture=" + culture);
						return;
					}
					// From here on aliasPath is the culture version's ID path, so the permission
					// check refers to that node.
					aliasPath = Convert.ToString(node.GetValue("IDPath"));
				}

				// Check permissions
				if (!Functions.IsAuthorizedPerResource("CMS.Content", "Read") && !(Functions.IsAuthorizedPerNode(aliasPath, TreePathTypeEnum.Explicit, NodePermissionsEnum.Read))) {
					Functions.RedirectToAccessDenied(aliasPath, "Read (products.aspx)");
					return;
				}

				if (node != null) {
					// Get ID of the product this node represents
					int productId = Convert.ToInt32(node.GetValue("ComProductID"));
					// A ComProductID above zero means the node is already linked to a product
					// record.
					if (productId > 0) {
						// Node is product page
						Product product = new Product(productId, new GeneralConnection(Functions.GetConnectionString()));
						chkProduct.Checked = true;
						// Asks for confirmation before unchecking; single quotes in the resource
						// text are escaped so they cannot end the JavaScript string literal.
						chkProduct.Attributes.Add("onclick", "if (this.checked == false) return confirm('" + ResMan.GetString("ContentProducts.RemoveConfirmation").Replace("'", "\\'") + "');");

						// Show data
						if ((product != null) && !product.IsEmpty()) {
							this.lblProductIDValue.Text = Convert.ToString(product.GetValue("ProductID"));
							this.txtProductName.Text = Convert.ToString(product.GetValue("ProductName"));
							this.txtProductPrice.Text = Convert.ToString(product.GetValue("ProductPrice"));
							this.txtProductCode.Text = Convert.ToString(product.GetValue("ProductCode"));
							// Nullable value
							this.txtProductVatRate.Text = Convert.ToString(product.GetValue("ProductVatRate"));
							this.chkProductIsActive.Checked = Convert.ToBoolean(product.GetValue("ProductIsActive"));
						}
					}
					else {
						// Try to get default values
						this.txtProductName.Text = Convert.ToString(node.GetValue("NodeName"));
						this.chkProductIsActive.Checked = true;
					}
				}
			}
			// On postback this runs before btnOK_Click, using the posted checkbox state.
			this.SetEditMode();
		}

		
		/// <summary>
		/// Saves the form: it updates the linked product or inserts a new one and links it, showing
		/// either a confirmation or the error text in lblError.
		/// </summary>
		private void btnOK_Click(object sender, System.EventArgs e) {
			// IsValid both collects error messages and shows lblError; nothing is saved when it
			// returns false.
			if (this.IsValid()) {
				// Get parameters from query string
				string aliasPath = "" + Request.QueryString["idpath"];
				string culture = "" + Request.QueryString["culture"];

				TreeProvider tree = Functions.GetTreeProvider();
				TreeNode node = tree.SelectSingleNode(aliasPath, TreePathTypeEnum.Explicit);

				// Check if the culture version selected in the tree has already been created
				if (Functions.UseMultilingualSupport() & ("" + culture != "")) {
					string cultureAlias = Convert.ToString(node.GetValue("AliasPath"));
					node = tree.SelectSingleNode("/" + culture + Functions.RemoveCultureFromAliasPath(cultureAlias), TreePathTypeEnum.Single);
					if (node == null) {
						// Same culture handling as Page_Load: a missing culture version sends the
						// user to create it.
						Response.Redirect("NewCultureVersion.aspx?idpath=" + aliasPath + "&aliaspath=" + cultureAlias + "&culture=" + culture);
						return;
					}
					aliasPath = Convert.ToString(node.GetValue("IDPath"));
				}

				if (node != null) {
					// Prepare database connection
					GeneralConnection conn = new GeneralConnection(Functions.GetConnectionString());

					// Get ID of the product this node represents
					int productId = Convert.ToInt32(node.GetValue("ComProductID"));
					// An existing link needs Modify permission and leads to an update; no link
					// needs Create permission and leads to an insert.
					if (productId > 0) {
						// Check permissions for modify
						if (!Functions.IsAuthorizedPerResource("CMS.Content", "Modify") && !Functions.IsAuthorizedPerNode(aliasPath, TreePathTypeEnum.Explicit, NodePermissionsEnum.Modify)) {
							Functions.RedirectToAccessDenied(aliasPath, "Modify (products.aspx)");
							return;
						}


						// Open node for editing
						Product product = new Product(productId, conn);
						if ((product != null) && !product.IsEmpty()) {
							product.SetValue("ProductName", this.txtProductName.Text.Trim());
							// double.Parse only runs after IsValid has confirmed the price is
							// numeric.
							product.SetValue("ProductPrice", double.Parse(this.txtProductPrice.Text.Trim()));
							product.SetValue("ProductCode", this.txtProductCode.Text.Trim());
							// Nullable value
							if ("" + this.txtProductVatRate.Text.Trim() != "") {
								product.SetValue("ProductVatRate", double.Parse(this.txtProductVatRate.Text.Trim()));
							}
							else {
								// An empty VAT box stores null, clearing any previous rate.
								product.SetValue("ProductVatRate", null);
							}
							product.SetValue("ProductIsActive", this.chkProductIsActive.Checked);
							// Without this the node update would run outside the transaction on
							// its provider's own connection.
							node.TreeProvider.Connection = conn;
							conn.DataConnection.Open();
							// The connection must be open before the transaction starts.
							conn.DataConnection.BeginTransaction();
							try {
								product.Update();
								// Unchecking keeps and updates the product record but clears
								// ComProductID on the node, then resets the form to the defaults
								// shown for an unlinked node.
								if (!this.chkProduct.Checked) {
									// Remove relation with product object
									node.SetValue("ComProductID", null);
									node.Update();
									this.txtProductName.Text = Convert.ToString(node.GetValue("NodeName"));
									this.txtProductPrice.Text = "";
									this.txtProductCode.Text = "";
									this.txtProductVatRate.Text = "";
									this.lblProductIDValue.Text = "";
									this.chkProductIsActive.Checked = true;
								}
								// The commit happens before the synchronization log entry, so a
								// failure inside the try leaves nothing logged.
								conn.DataConnection.CommitTransaction();
								CommonMethods.LogSynchronization(Functions.GetTreeProvider(), node, "UPDATEDOC");
							}
							catch (Exception ex) {
								// Rolling back undoes both the product and the node change; the
								// exception message becomes the page error.
								conn.DataConnection.RollbackTransaction();
								this.lblError.Text = ex.Message;
							}
							finally {
								// The connection is closed whether the save succeeded or failed.
								conn.DataConnection.Close();
							}
						}
						else {
							// The node points to a product ID with no record behind it.
							this.lblError.Text = ResMan.GetString("ContentProducts.ErrorProductNotExist");
						}
						// Show error message
						if ("" + this.lblError.Text != "") {
							this.lblError.Visible = true;
							return;
						}

						this.lblInfo.Text = ResMan.GetString("ContentProducts.ChangesSaved");
						this.lblInfo.Visible = true;
					}
					else {
						// Check permissions for create
						if (!Functions.IsAuthorizedPerResource("CMS.Content", "Create") && !Functions.IsAuthorizedPerNode(aliasPath, TreePathTypeEnum.Explicit, NodePermissionsEnum.Create)) {
							Functions.RedirectToAccessDenied(aliasPath, "Create (products.aspx)");
							return;
						}
						else if (!this.chkProduct.Checked) {
							this.lblError.Text = ResMan.GetString("ContentProducts.ErrorInsertionNotChecked");
						}
						else {
							// Open new node for editing
							Product product = new Product(conn);
							product.SetValue("ProductName", this.txtProductName.Text.Trim());
							product.SetValue("ProductPrice", double.Parse(this.txtProductPrice.Text.Trim()));
							product.SetValue("ProductCode", this.txtProductCode.Text.Trim());
							// Unlike the update path, an empty VAT rate leaves the value unset
							// instead of writing null.
							if ("" + this.txtProductVatRate.Text.Trim() != "") {
								product.SetValue("ProductVatRate", double.Parse(this.txtProductVatRate.Text.Trim()));
							}
							product.SetValue("ProductIsActive", this.chkProductIsActive.Checked);
							node.TreeProvider.Connection = conn;
							conn.DataConnection.Open();
							conn.DataConnection.BeginTransaction();
							try {
								// Insert runs first so ProductID is assigned before it is copied
								// onto the node's ComProductID.
								product.Insert();
								node.SetValue("ComProductID", product.GetValue("ProductID"));
								node.Update();
								this.lblProductIDValue.Text = Convert.ToString(product.GetValue("ProductID"));
								// Adds the same unlink confirmation that Page_Load adds for linked
								// nodes.
								this.chkProduct.Attributes.Add("onclick", "if (this.checked == false) return confirm('" + ResMan.GetString("ContentProducts.RemoveConfirmation").Replace("'", "\\'") + "');");
								conn.DataConnection.CommitTransaction();
								CommonMethods.LogSynchronization(Functions.GetTreeProvider(), node, "UPDATEDOC");
							}
							catch (Exception ex) {
								conn.DataConnection.RollbackTransaction();
								this.lblError.Text = ex.Message;
							}
							finally {
								conn.DataConnection.Close();
							}
						}

						// Show error message
						if ("" + this.lblError.Text != "") {
							this.lblError.Visible = true;
							return;
						}

						this.lblInfo.Text = ResMan.GetString("ContentProducts.ChangesInserted");
						this.lblInfo.Visible = true;
					}
				}
			}
		}


		/// <summary>
		/// Checks every field and appends each failure message with a trailing space, so a blank
		/// name plus price "abc" yields two messages at once; it returns false if any check failed.
		/// </summary>
		private bool IsValid() {
			// Check empty values
			bool result = true;
			if ("" + this.txtProductName.Text.Trim() == "") {
				this.lblError.Text += ResMan.GetString("ContentProducts.ErrorEmptyProductName") + " ";
				result = false;
			}
			if ("" + this.txtProductPrice.Text.Trim() == "") {
				this.lblError.Text += ResMan.GetString("ContentProducts.ErrorEmptyProductPrice") + " ";
				result = false;
			}
			else if (!Information.IsNumeric(this.txtProductPrice.Text.Trim())) {
				this.lblError.Text += ResMan.GetString("ContentProducts.ErrorInvalidProductPrice") + " ";
				result = false;
			}
			// VAT rate is optional; it is only checked when something was entered.
			if (("" + this.txtProductVatRate.Text.Trim() != "") && !Information.IsNumeric(this.txtProductVatRate.Text.Trim())) {
				this.lblError.Text += ResMan.GetString("ContentProducts.ErrorInvalidProductVatRate") + " ";
				result = false;
			}
			if ("" + this.lblError.Text != "") {
				this.lblError.Visible = true;
			}
			return result;
		}


		/// <summary>
		/// Every input and the OK button follow chkProduct, so an unlinked node cannot be edited
		/// until the box is checked.
		/// </summary>
		private void SetEditMode() {
			this.txtProductName.Enabled = this.chkProduct.Checked;
			this.txtProductPrice.Enabled = this.chkProduct.Checked;
			this.txtProductCode.Enabled = this.chkProduct.Checked;
			this.txtProductVatRate.Enabled = this.chkProduct.Checked;
			this.chkProductIsActive.Enabled = this.chkProduct.Checked;
			this.btnOK.Enabled = this.chkProduct.Checked;
		}

		#region "Event handling"
		/// <summary>
		/// Attaches the event handlers before the base Init runs.
		/// </summary>
		override protected void OnInit(EventArgs e) {
			InitializeComponent();
			base.OnInit(e);
		}
		#endregion
	}
}
