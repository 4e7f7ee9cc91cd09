/*
 * Lets the user pick a document type for a new child of the node named by the IDPath query value,
 * then forwards to that type's edit page in insert mode. On the first request, Page_Load finds the
 * parent's class and runs the CMS.Class.SelectByParentClassID query with it. It binds the returned
 * classes to the list, or shows the no-allowed-child panel when there are none. btnOK_Click
 * requires a selection and create rights, reads the class's CMSEditPage setting and redirects with
 * idpath, action=insert and classname.
 */
using System;
using System.Data;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.ComponentModel;
using System.Xml.Serialization;

using Kentico.CMS.TreeEngine;
using Kentico.CMS.MetadataEngine;
using Kentico.CMS.DataEngine;

namespace Kentico.CMS.CMSDesk
{
	[System.CLSCompliant(false)]
	public class _New : System.Web.UI.Page
	{
        protected string parentIDPath;
        protected Label lblHeader;
        protected Label lblChooseType;
        protected ListBox lstClasses;
        protected Button btnOK;
        protected Panel Panel1;
        protected Panel Panel2;
        protected Label lblNoAllowedChild;
        protected Label lblError;
        protected Literal ltlScript;
        private object designerPlaceholderDeclaration;

        #region "Web Form Designer generated code"

		[System.Diagnostics.DebuggerStepThrough()]
		private void InitializeComponent()
		{
			base.Load += new System.EventHandler(Page_Load);
			this.btnOK.Click += new System.EventHandler(this.btnOK_Click);

		}

		private void Page_Init(object sender, System.EventArgs e)
		{
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
		}

		#endregion
        
		private void Page_Load(object sender, System.EventArgs e)
		{
            // Read on every request, postbacks included, because btnOK_Click builds its redirect
            // from it.
            parentIDPath = "" + Request.QueryString["IDPath"];
			 
			ltlScript.Text = "";
			if (!this.Page.IsPostBack)
			{
                lblHeader.Text = ResMan.GetString("New.Header");
                lblChooseType.Text = ResMan.GetString("New.ChooseType");
                btnOK.Text = ResMan.GetString("New.OK");
                lblNoAllowedChild.Text = ResMan.GetString("New.NoAllowedChild");

				DataSet ds = null;
				object[,] parameters = new object[1,3];
				TreeProvider tree = null;
            	Kentico.CMS.TreeEngine.TreeNode node = null;
                int parentClassID = 0;

                tree = Functions.GetTreeProvider();
                
                tree.Connection.DataConnection.Open();
                
                node = tree.SelectSingleNode(parentIDPath, TreePathTypeEnum.Explicit);
                // When no node is found at the path, the query runs with class ID -1 instead of a
                // real parent class.
                if (node == null)
                {
                    parentClassID = -1;
                }
                else
                {
                    parentClassID = Convert.ToInt32(node.GetValue("ClassID"));
                }

                // The parameter array has one row: slot 0 holds the name and slot 1 the value,
                // while slot 2 is left unset.
                parameters[0,0] = "@ParentClassID";
				parameters[0,1] = parentClassID;
				ds = tree.Connection.ExecuteQuery("CMS.Class.SelectByParentClassID", parameters);

				tree.Connection.DataConnection.Close();
                
				lstClasses.DataSource = ds.Tables[0];
				lstClasses.DataTextField = "ClassDisplayName";
				lstClasses.DataValueField = "ClassName";
				lstClasses.DataBind();
                
                // Exactly one panel is visible: Panel1 when at least one class is returned, Panel2
                // when none is.
                if (ds.Tables[0].Rows.Count > 0)
                {
                    Panel1.Visible = true;
                    Panel2.Visible = false;
                }
                else
                {
                    Panel1.Visible = false;
                    Panel2.Visible = true;
                }
			}
		}

		private void btnOK_Click(object sender, System.EventArgs e)
		{
            // Without a selection the handler stops here, before any rights check or redirect.
            if (this.lstClasses.SelectedItem == null)
			{
				this.lblError.Visible = true;
                this.lblError.Text = ResMan.GetString("New.Error_NoItemSelected");
				return;
			}
            
            // Redirect to access denied if not authorized
            if (Functions.IsAuthorizedPerClass(lstClasses.SelectedItem.Value, "create") |
                Functions.IsAuthorizedPerResource("CMS.Content", "Create"))
            {
                // A class with no CMSEditPage setting falls back to Edit.aspx. For example, with
                // an empty setting, parent path P and class cms.menuitem, the target is
                // Edit.aspx?idpath=P&action=insert&classname=cms.menuitem.
                string editPage = Kentico.CMS.MetadataEngine.MetadataProvider.GetSettingsValue(lstClasses.SelectedItem.Value, "CMSEditPage");
                if ("" + editPage == "")
                {
                    editPage = "Edit.aspx";
                }
                Response.Redirect(editPage + "?idpath=" + parentIDPath + "&action=insert&classname=" + lstClasses.SelectedValue);
            }
            else
            {
                // A refused create keeps the user on this page with a message rather than
                // redirecting to the access-denied page.
                lblError.Text = ResMan.GetString("AccessDenied.NotAllowedToCreateDocument");
            }
		}

		protected override void OnInit(EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}
	}
}
