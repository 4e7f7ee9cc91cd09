/*
 * Offers the document types that may be created under the parent node named by the IDPath query
 * value, and sends the user to that type's editing page. On first load it asks the header frame to
 * switch to edit mode, looks up the parent's class, and binds the allowed child classes to the
 * list, or shows the "no allowed child" panel when there are none. When exactly one type is
 * allowed, it selects that type and runs the OK handler straight away. The OK handler checks that
 * a type is selected and that any one of three permission checks passes, then redirects with the
 * parent path, an insert action and the class name.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;

using Kentico.CMS.DataEngine;
using Kentico.CMS.TreeEngine;
using Kentico.CMS.MetadataEngine;

using TreeNode = Kentico.CMS.TreeEngine.TreeNode;

namespace Kentico.CMS.CMSDesk
{
    public class NewDoc : Page
    {
        /// <summary>
        /// Set at the start of every request from the IDPath query value, and reused by btnOK_Click
        /// for the permission check and the redirect.
        /// </summary>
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
        protected Literal ltlSetModeScript;
        private object designerPlaceholderDeclaration;

        /// <summary>
        /// Initializes the NewDoc control.
        /// </summary>
        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
            this.Load += new System.EventHandler(this.Page_Load);
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);

        }

        /// <summary>
        /// Handles the PageInit event of the NewDoc control.
        /// </summary>
        private void Page_Init(object sender, System.EventArgs e)
        {
            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            //
            InitializeComponent();

        }


        /// <summary>
        /// PageLoad, setup page controls fore fist loading
        /// </summary> 
        private void Page_Load(object sender, System.EventArgs e)
        {
            // Concatenating with "" turns a missing IDPath into "" rather than null.
            parentIDPath = string.Concat("", Request.QueryString["IDPath"]);

            ltlScript.Text = "";

            if (!Page.IsPostBack)
            {
                // On first load only, emits a script that tells the header frame to switch to edit
                // mode; the try/catch ignores errors such as the header frame or its SetMode
                // function not existing.
                ltlSetModeScript.Text = "<script language=\"JavaScript\">\r\n";
                ltlSetModeScript.Text += " try \r\n";
                ltlSetModeScript.Text += " { \r\n";
                ltlSetModeScript.Text += "  parent.frames['header'].SetMode('edit'); \r\n";
                ltlSetModeScript.Text += " } \r\n";
                ltlSetModeScript.Text += " catch (e)\r\n";
                ltlSetModeScript.Text += " { \r\n";
                ltlSetModeScript.Text += " } \r\n";
                ltlSetModeScript.Text += "</script>\r\n";
            }
            else
            {
                // Cleared on postback so the mode-switch script is not emitted again.
                ltlSetModeScript.Text = "";
            }

            if (!Page.IsPostBack)
            {
                
                lblHeader.Text = ResMan.GetString("New.Header");
                lblChooseType.Text = ResMan.GetString("New.ChooseType");
                btnOK.Text = ResMan.GetString("New.OK");
                lblNoAllowedChild.Text = ResMan.GetString("New.NoAllowedChild");

                DataSet ds = null;
                // The parameter array has a single row, holding the name in slot [0,0] and the
                // value in slot [0,1].
                object[,] parameters = new object[1, 3];
                TreeProvider tree = null;
                TreeNode treeNode = null;
                int parentClassID = 0;

                tree = Functions.GetTreeProvider();
                // The connection is opened explicitly for the node lookup and the class query, and
                // closed right after the query.
                tree.Connection.DataConnection.Open();
                treeNode = tree.SelectSingleNode(parentIDPath, TreePathTypeEnum.IDPath);

                if (treeNode == null)
                {
                    // If no node matches the ID path, -1 is passed as the parent class ID.
                    parentClassID = -1;
                }
                else
                {
                    parentClassID = System.Convert.ToInt32(treeNode.GetValue("ClassID"));
                }

                parameters[0, 0] = "@ParentClassID";
                parameters[0, 1] = parentClassID;

                ds = tree.Connection.ExecuteQuery("CMS.Class.SelectByParentClassID", parameters);
                tree.Connection.DataConnection.Close();

                // The list shows ClassDisplayName and carries ClassName as its value, which
                // btnOK_Click checks permissions against and passes on in the redirect.
                lstClasses.DataSource = ds.Tables[0];
                lstClasses.DataTextField = "ClassDisplayName";
                lstClasses.DataValueField = "ClassName";
                lstClasses.DataBind();

                // If found any allowed documents
                if (ds.Tables[0].Rows.Count > 0)
                {
                    // Panel1 (the type chooser) and Panel2 (the "no allowed child" message) are
                    // shown one at a time.
                    Panel1.Visible = true;
                    Panel2.Visible = false;

                    // With exactly one allowed type, the chooser is skipped: that type is selected
                    // and the OK handler is called directly, redirecting without a click.
                    if (lstClasses.Items.Count == 1)
                    {
                        lstClasses.SelectedIndex = 0;
                        btnOK_Click(sender, e);
                    }
                }
                // If there is no allowed children
                else
                {
                    Panel1.Visible = false;
                    Panel2.Visible = true;
                }
            }
        }


        /// <summary>
        /// BtnOK click; creates new document
        /// </summary>
        private void btnOK_Click(object sender, System.EventArgs e)
        {
            string EditPage = null;

            // check if at least one class was selected
            if (lstClasses.SelectedItem == null)
            {
                // If no type is selected, the error label is shown and the method returns without
                // redirecting.
                lblError.Visible = true;
                lblError.Text = ResMan.GetString("New.Error_NoItemSelected");
                return;
            }

            // Check permissions
            if (Functions.IsAuthorizedPerClass(lstClasses.SelectedItem.Value, "create")
                || Functions.IsAuthorizedPerResource("CMS.Content", "Create")
                || Functions.IsAuthorizedPerNode(parentIDPath, TreePathTypeEnum.IDPath, NodePermissionsEnum.Create))
            {
                // Get page for creating new item from class metadata
                EditPage = MetadataProvider.GetSettingsValue(lstClasses.SelectedItem.Value, "CMSEditPage");
                // A null or empty CMSEditPage setting falls back to Edit.aspx.
                if (string.Concat(EditPage, "") == "")
                {
                    EditPage = "Edit.aspx";
                }

                // Redirect to EditPage
                Response.Redirect(EditPage + "?idpath=" + parentIDPath + "&action=insert&classname=" + lstClasses.SelectedValue);
                // Response.Redirect normally ends the response, and the return also keeps the
                // access-denied text below from being set.
                return;
            }

            // Reached only when all three permission checks fail, that is class create,
            // CMS.Content Create and node Create on the parent.
            lblError.Text = ResMan.GetString("AccessDenied.NotAllowedToCreateDocument");
        }


        /// <summary>
        /// Handles the PageInit event of the NewDoc control.
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            //
            InitializeComponent();
            // Load and button handlers are registered in InitializeComponent before the base
            // initialization runs.
            base.OnInit(e);
        }
    }
}
