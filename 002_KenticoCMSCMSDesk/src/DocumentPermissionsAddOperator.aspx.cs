/*
 * Lets a user find roles and users by name, add the chosen ones to a document's permission list,
 * and then close the dialog. Page_Load reads the document's idpath, fills the labels from
 * resources, and sends users without rights to the access-denied page. On postback ASP.NET raises
 * the button handlers after Load, so idpath is already set when btnOK_Click uses it.
 * btnSearch_Click fills lstItems from a database query. btnOK_Click turns each selected entry into
 * a user or role permission record on the node, and both OK and Cancel end with CloseWindow's
 * client script.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Web.UI.WebControls;

using Kentico.CMS.DataEngine;

namespace Kentico.CMS.CMSDesk
{
	public class DocumentPermissionsAddOperator : System.Web.UI.Page
	{
		#region "Page events"

		#region "Private declarations"
		protected string idpath = null;
		protected string mtitle = null;

		protected Label lblHeader;
		protected TextBox txtSearch;
		protected Button btnSearch;
		protected ListBox lstItems;
		protected Button btnOK;
		protected Button btnCancel;
		protected Literal ltlScript;
		#endregion

		#region "Code behind"

		private void Page_Init(object sender, EventArgs e)
		{
			// CODEGEN: This method call is required by the Web Form Designer
			// Do not modify it using the code editor.
			InitializeComponent();
		}

		#region "Web Form Designer generated code"
		private System.Object designerPlaceholderDeclaration;

		override protected void OnInit(EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		[System.Diagnostics.DebuggerStepThrough()]
		private void InitializeComponent()
		{
			this.Load += new System.EventHandler(this.Page_Load);
			this.btnSearch.Click += new System.EventHandler(this.btnSearch_Click);
			this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
			this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
		}
		#endregion

		private void Page_Load(System.Object sender, System.EventArgs e)
		{
			// Prefixing an empty string turns a missing idpath parameter into "" rather than null.
			idpath = "" + Request.QueryString["idpath"];
			lblHeader.Text = ResMan.GetString("DocumentPermissionsAddOperator.Header");
			btnSearch.Text = ResMan.GetString("DocumentPermissionsAddOperator.SearchButton");
			btnOK.Text = ResMan.GetString("DocumentPermissionsAddOperator.OK");
			btnCancel.Text = ResMan.GetString("DocumentPermissionsAddOperator.Cancel");
			mtitle = ResMan.GetString("DocumentPermissionsAddOperator.Title");

			// Access needs either the ModifyPermissions right on the CMS.Content resource or Owner
			// permission on this one node.
			if (!(Functions.IsAuthorizedPerResource("CMS.Content", "ModifyPermissions") | Functions.IsAuthorizedPerNode(idpath, TreeEngine.TreePathTypeEnum.SingleNode, TreeEngine.NodePermissionsEnum.Owner)))
			{
				Functions.RedirectToAccessDenied(idpath, "Modify permissions (documentpermissions.aspx)");
			}
		}


		private void btnSearch_Click(System.Object sender, System.EventArgs e)
		{			 
			GeneralConnection conn = new GeneralConnection();
            DataSet ds = null;
            object[,] parameters = new object[1, 3];
            parameters[0, 0] = "@search";
            // The search text is wrapped in % signs, so "adm" becomes "%adm%" and an empty box
            // gives "%%".
            parameters[0, 1] = "%" + txtSearch.Text + "%";
            conn.ConnectionString = Functions.GetConnectionString();
            ds = conn.ExecuteQuery("CMS.Role.SelectRolesAndUsers", parameters);
            
			// The query's first table must provide OperatorName for the displayed text and
			// OperatorID for the item value.
			lstItems.DataSource = ds.Tables[0];
			lstItems.DataTextField = "OperatorName";
			lstItems.DataValueField = "OperatorID";
			lstItems.DataBind();
		}


		private void btnOK_Click(System.Object sender, System.EventArgs e)
        {                                 
            // Get all selected items
			ListItem item = null;
            Kentico.CMS.TreeEngine.AclProvider prov = new Kentico.CMS.TreeEngine.AclProvider(Functions.GetTreeProvider());
			foreach (ListItem itemTmp in lstItems.Items)
			{
				item = itemTmp;
				if (item.Selected)
				{
					// OperatorID values carry a one-character type prefix that Substring(1)
					// strips. "U12" adds user 12, and any other prefix is treated as a role ID;
					// int.Parse throws if the rest is not a number.
					if (item.Value.StartsWith("U"))
					{
                        prov.SetUserPermissions(idpath, TreeEngine.TreePathTypeEnum.SingleNode, 0, 0, int.Parse(item.Value.Substring(1)));
					}
					else
					{
                        prov.SetRolePermissions(idpath, TreeEngine.TreePathTypeEnum.SingleNode, 0, 0, int.Parse(item.Value.Substring(1)));
					}
				}
			}

			// Close window
			CloseWindow();
		}


		private void btnCancel_Click(System.Object sender, System.EventArgs e)
		{            
			CloseWindow();
		}


		#region "Private methods"

		/// <summary>
		/// The script runs when the posted-back page renders and calls CloseAndRefresh, which must
		/// exist in the page's client script.
		/// </summary>
		private void CloseWindow()
		{                               
			// Close window
			ltlScript.Text = "<script language=\"javascript\">";
			ltlScript.Text += " CloseAndRefresh(); ";
			ltlScript.Text += "</script>";
		}

		#endregion

		#endregion
		#endregion
	}
}
