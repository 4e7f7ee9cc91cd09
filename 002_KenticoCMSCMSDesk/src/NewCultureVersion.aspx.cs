using System;
using System.ComponentModel;
using System.Data;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

using Kentico.CMS.DataEngine;
using Kentico.CMS.TreeEngine;

using TreeNode = Kentico.CMS.TreeEngine.TreeNode;

namespace Kentico.CMS.CMSDesk
{
    public class NewCultureVersion : Page
    {
        protected Label lblHeader;
        protected Label lblInfo;
        protected Button btnCreateNew;
        protected Label lblCreateParentNode;
        protected CheckBox chkUseDefault;
        private object designerPlaceholderDeclaration;

        /// <summary>
        /// Initializes the NewCultureVersion control.
        /// </summary>
        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
            this.Load += new System.EventHandler(this.Page_Load);
            this.btnCreateNew.Click += new System.EventHandler(this.btnCreateNew_Click);

        }

        /// <summary>
        /// Handles the PageInit event of the NewCultureVersion control.
        /// </summary>
        private void Page_Init(object sender, System.EventArgs e)
        {
            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            //
            InitializeComponent();

        }

        /// <summary>
        /// Sets the page texts on page load
        /// </summary> 
        private void Page_Load(object sender, System.EventArgs e)
        {
            // Set resource strings
            lblHeader.Text = ResMan.GetString("NewCultureVersion.Header");
            lblInfo.Text = ResMan.GetString("NewCultureVersion.Info");
            btnCreateNew.Text = ResMan.GetString("NewCultureVersion.CreateNew");
            chkUseDefault.Text = ResMan.GetString("NewCultureVersion.UseDefaultCulture");
        }

        /// <summary>
        /// Click on create copy press
        /// </summary>
        private void btnCreateNew_Click(object sender, System.EventArgs e)
        {
            string aliasPath = Request.QueryString["aliaspath"] + "";
            string culture = Request.QueryString["culture"] + "";

            // Default culture idpath
            string defaultCultureIdPath = Request.QueryString["idpath"] + "";

            string parentIDPath = null;

            TreeProvider tree = Functions.GetTreeProvider();
            TreeNode node = null;
            string classname = null;

            string parentAliasPath = null;

            bool result = false;

            node = tree.SelectSingleNode(defaultCultureIdPath, TreePathTypeEnum.IDPath);
            classname = System.Convert.ToString(node.GetValue("classname"));

            // Get parent node
            parentAliasPath = "/" + culture + Functions.RemoveCultureFromAliasPath(Functions.GetParentPath(aliasPath));
            aliasPath = "/" + culture + Functions.RemoveCultureFromAliasPath(aliasPath);

            node = tree.SelectSingleNode(parentAliasPath, TreePathTypeEnum.AliasPath);
            // If the parent does not exist in the target culture
            if (node == null)
            {
                // Try to create parent node if settings key is allowed
                if (Functions.GetConfigValue("CMSCreateTranslatedParentDocuments").Trim().ToLower() != "false")
                {
                    node = Functions.CreateNodePath(Functions.GetParentPath(aliasPath));

                    result = true;
                }
                else
                {
                    while (node == null)
                    {
                        // Try higher level
                        parentAliasPath = Functions.GetParentPath(parentAliasPath);

                        node = tree.SelectSingleNode(parentAliasPath, TreePathTypeEnum.AliasPath);
                    }

                    lblCreateParentNode.Text = ResMan.GetString("NewCultureVersion.ErrorCreateParentFirst") + " " + Functions.RemoveCultureFromAliasPath(System.Convert.ToString(node.GetValue("NamePath")));
                }
            }
            else
            {
                result = true;
            }

            if (result == true)
            {
                parentIDPath = Convert.ToString(node.GetValue("idpath"));
                
                string useDefaultCulture = null;

                if (chkUseDefault.Checked == true)
                {
                    useDefaultCulture = "1";
                }
                else
                {
                    useDefaultCulture = "0";
                }

                // Redirect to creat new document page
                Response.Redirect("edit.aspx?action=insert&idpath=" + parentIDPath + "&defaultcultureidpath=" + defaultCultureIdPath + "&classname=" + classname + "&copydefaultculture=" + useDefaultCulture);
            }
        }

        /// <summary>
        /// Handles the PageInit event of the NewCultureVersion control.
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            //
            InitializeComponent();
            base.OnInit(e);
        }
    }
}
