/*
 * Serves a form that creates a document, or renames an existing one, where the node name is the
 * only edited field; the query-string action picks between the two. Page_Load resolves the class
 * name (from the stored node when editing, from the query string otherwise) and checks read or
 * create rights. On the first request it also copies the action and ID path into view state and
 * fills the name box. btnOK_Click checks rights again against those view-state copies, writes the
 * node and emits a script that refreshes the header frame. After an insert it switches view state
 * to edit, so a later submit updates the same node.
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
using TreeNode = Kentico.CMS.TreeEngine.TreeNode;
using Kentico.CMS.MetadataEngine;
using Kentico.CMS.DataEngine;

namespace Kentico.CMS.CMSDesk
{
	public class EditNonCoupled : System.Web.UI.Page
	{
        protected System.Web.UI.WebControls.Label lblHeader;
		protected System.Web.UI.WebControls.Label lblInfo;
		protected System.Web.UI.WebControls.Label lblError;
        protected System.Web.UI.WebControls.Button btnOK;
        protected System.Web.UI.WebControls.Button btnCancel;
        protected System.Web.UI.WebControls.Literal ltlScript;
        protected System.Web.UI.WebControls.Label lblNodeName;
        protected System.Web.UI.WebControls.TextBox txtNodeName;
        private object designerPlaceholderDeclaration;

        #region "Web Form Designer generated code"

		/// <summary>
		/// Wires Load and both button handlers; OnInit calls this before base.OnInit, so the
		/// handlers are attached before the Load event is raised.
		/// </summary>
		[System.Diagnostics.DebuggerStepThrough()]
		private void InitializeComponent()
		{
			base.Load += new System.EventHandler(Page_Load);
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);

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
            // Prefixing an empty string turns a missing query parameter into an empty string
            // instead of null, so the comparisons below need no null checks.
            string idpath = "" + Request.QueryString["idpath"];
            string action = "" + Request.QueryString["action"];
            // ClassName is kept in view state, so it is resolved only on the first request and
            // read back from view state on postbacks.
            if (!this.Page.IsPostBack)
            {
                TreeProvider tree = Functions.GetTreeProvider();
                TreeNode node = null;
                if (action == "edit")
                {
                    // When editing, the class comes from the stored node addressed by its explicit
                    // ID path.
                    node = tree.SelectSingleNode(idpath, TreePathTypeEnum.Explicit);
                    ClassName = Convert.ToString(node.GetValue("ClassName"));
                }
                else
                {
                    ClassName = "" + Request.QueryString["classname"];
                }
            }

            //Redirect to access denied if not authorized
            if (action == "edit")
            {
                // The single bar evaluates both checks. Access is allowed when either the
                // node-level read permission or the module-wide CMS.Content read permission is
                // granted, and it is refused only when both fail.
                if (!(Functions.IsAuthorizedPerNode("" + Request.QueryString["idpath"], TreePathTypeEnum.Explicit, NodePermissionsEnum.Read) |
                    Functions.IsAuthorizedPerResource("CMS.Content", "Read")))
                {
                    Functions.RedirectToAccessDenied("" + Request.QueryString["idpath"], "Read");
                    return;
                }
            }
            else
            {
                // An insert has no node yet, so rights are checked against the class being created
                // or the module-wide create permission.
                if (!(Functions.IsAuthorizedPerClass(ClassName, "Create") |
                    Functions.IsAuthorizedPerResource("CMS.Content", "Create")))
                {
                    Functions.RedirectToAccessDenied("" + Request.QueryString["idpath"], "Read");
                    return;
                }
            }

			// Messages and the script literal are cleared on every request, so a notice or refresh
			// script from the previous postback is not emitted again.
			lblError.Text = "";
            ltlScript.Text = "";
            lblInfo.Text = "";

			if (!this.Page.IsPostBack)
			{
                // The action is trimmed and lower-cased, then stored in view state together with
                // the ID path. The postback handler reads these copies rather than the query
                // string, which lets it turn an insert into an edit afterwards.
                ViewState["action"] = Microsoft.VisualBasic.Strings.LCase(Microsoft.VisualBasic.Strings.Trim("" + Request.QueryString["action"]));
                ViewState["IDPath"] = "" + Request.QueryString["idpath"];

                lblHeader.Text = ResMan.GetString("EditNonCoupled.Header");
                lblNodeName.Text = ResMan.GetString("EditNonCoupled.NodeName");
                btnOK.Text = ResMan.GetString("EditNonCoupled.OK");
                btnCancel.Text = ResMan.GetString("EditNonCoupled.Cancel");
                
                if ((Convert.ToString(ViewState["action"]) == "edit"))
				{
					TreeProvider tree = null;
					TreeNode node = null;

					tree = Functions.GetTreeProvider();
					// This lookup passes ClassName as well as the path; if no node is found, the
					// name box stays empty.
					node = tree.SelectSingleNode(Convert.ToString(ViewState["IDPath"]), TreePathTypeEnum.Explicit, ClassName);

                    if (node != null)
                    {
                        this.txtNodeName.Text = "" + Convert.ToString(node.GetValue("NodeName"));
                    }
                }
			}
            
		}
        
        /// <summary>
        /// Rights are checked again on submit, because view state now decides between create and
        /// modify.
        /// </summary>
        private void btnOK_Click(object sender, System.EventArgs e)
        {
            //Redirect to access denied if not authorized
            if (Convert.ToString(ViewState["action"]) == "insert")
            {
                if (!(Functions.IsAuthorizedPerClass(ClassName, "Create") |
                    Functions.IsAuthorizedPerResource("CMS.Content", "Create")))
                {
                    Functions.RedirectToAccessDenied(Convert.ToString(ViewState["IDPath"]), "Create");
                    return;
                }
            }
            else
            {
                if (!(Functions.IsAuthorizedPerNode(Convert.ToString(ViewState["IDPath"]), TreePathTypeEnum.Explicit, NodePermissionsEnum.Modify) |
                    Functions.IsAuthorizedPerResource("CMS.Content", "Modify")))
                {
                    Functions.RedirectToAccessDenied(Convert.ToString(ViewState["IDPath"]), "Modify");
                    return;
                }
            }

            // A name made only of whitespace counts as empty. The handler returns before any tree
            // work, so nothing is written.
            if ("" + this.txtNodeName.Text.Trim() == "")
			{
                lblError.Text = ResMan.GetString("EditNonCoupled.ErrorEmptyNodeName") + " ";
				return;
			}

            TreeProvider tree = null;
            TreeNode node = null;

            tree = Functions.GetTreeProvider();

            // The connection is opened explicitly around the insert or update and closed after the
            // info label is set.
            tree.Connection.DataConnection.Open();
            if (Convert.ToString(ViewState["action"]) == "insert")
            {
                node = new TreeNode(ClassName, tree);
                node.SetValue("NodeName", this.txtNodeName.Text);

                // The new node is placed under the parent given by the stored ID path. Its
                // generated values, such as AliasPath and IDPath, are read only after this call.
                node.Insert(Convert.ToString(ViewState["IDPath"]), TreePathTypeEnum.Explicit);
                
                // Only inserts pass the new alias path to EnsureFriendlyURL.
                Functions.EnsureFriendlyURL(Convert.ToString(node.GetValue("AliasPath")));
            }
            else
            {
                node = tree.SelectSingleNode(Convert.ToString(ViewState["IDPath"]), TreePathTypeEnum.Explicit);
                node.SetValue("NodeName", this.txtNodeName.Text);
                node.Update();
            }

            lblInfo.Text = ResMan.GetString("EditNonCoupled.Saved");
            tree.Connection.DataConnection.Close();

            ltlScript.Text = "<script language=\"javascript\">";
            if (Convert.ToString(ViewState["action"]) == "insert")
            {
                // Both paths are escaped before they are placed inside single-quoted script
                // arguments. RefreshAfterInsert receives the new node's ID path first and the
                // parent's ID path second.
                ltlScript.Text +=
                    " parent.frames['header'].RefreshAfterInsert('" + EscapeScriptString(Convert.ToString(node.GetValue("idpath"))) + "', '" + EscapeScriptString(Convert.ToString(ViewState["IDPath"])) + "'); ";
            }
            else
            {
                ltlScript.Text +=
                    " parent.frames['header'].ReloadSelectedNode(); ";
            }
            ltlScript.Text += @"</script>";

            if (Convert.ToString(ViewState["action"]) == "insert")
            {
                // Switching to edit with the new node's ID path makes the next OK click update
                // this node; without this, every click would insert another child under the same
                // parent.
                ViewState["action"] = "edit";
                ViewState["IDPath"] = node.GetValue("IDPath");
            }
        }

        private static string EscapeScriptString(string value)
        {
            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            foreach (char c in "" + value)
            {
                if (char.IsLetterOrDigit(c) || c == '/' || c == '-' || c == '_' || c == '.' || c == ' ')
                {
                    sb.Append(c);
                }
                else
                {
                    sb.Append("\\u" + ((int)c).ToString("x4"));
                }
            }
            return sb.ToString();
        }

        private void btnCancel_Click(object sender, System.EventArgs e)
        {
            ltlScript.Text = "<script language=\"javascript\">";
            // Cancel saves nothing; it only writes a script that moves the browser back two
            // history entries.
            ltlScript.Text += " history.go(-2); ";
            ltlScript.Text += "</script>";
        }

        #region "Properties"

        /// <summary>
        /// Backed by view state, so the class resolved on the first request survives postbacks.
        /// When unset it reads as an empty string, because Convert.ToString of null returns an
        /// empty string.
        /// </summary>
        private string ClassName
        {
            get
            {
                return Convert.ToString(ViewState["classname"]);
            }
            set
            {
                ViewState["classname"] = value;
            }
        }

        #endregion

        protected override void OnInit(EventArgs e)
        {
            InitializeComponent();
            base.OnInit(e);
        }
	}
}
