namespace WebProjectCS
{
    using System;
    using System.Data;
    using System.Web;
    using System.Web.Security;
    using System.Web.UI;
    using System.Web.UI.WebControls;
    using System.Web.UI.WebControls.WebParts;
    using System.Web.UI.HtmlControls;

    using Kentico.CMS.TreeEngine;
    using TreeNode = Kentico.CMS.TreeEngine.TreeNode;
    using Kentico.CMS.CMSControls;

    public partial class Product_Category : System.Web.UI.Page
    {
        protected CMSTreeMenu CMSTreeMenu1;
        protected CMSBreadCrumbs CMSBreadCrumbs1;
        protected CMSRepeater CMSRepeater1;
        protected CMSEditModeButtons editCurrentCategory;
        protected CMSEditModeButtons editAddSubcategory;
        protected CMSEditModeButtons editAddProduct;
        protected CMSEditModeButtons editCurrentProduct;
        protected CMSViewer CMSViewer1;

        private void Page_Load(object sender, System.EventArgs e)
        {
            // The node is looked up with the session user's permissions, so a node hidden from
            // that user comes back null.
            TreeProvider tree = WebProjectCS.Functions.GetTreeProvider();
            // Appending an empty string turns a missing aliaspath into an empty path instead of
            // null.
            TreeNode node = tree.SelectSingleNode(Request.QueryString["aliaspath"]+"", TreePathTypeEnum.Page);

            // Page redirection for specified alias path
            if (node != null)
            {
                // if page is category - MenuItem class
                if (((string) node.GetValue("ClassName")).Trim().ToLower() == "cms.menuitem")
                {
                    // Category: Show repeater with sub categories
                    CMSRepeater1.Visible = true;
                    // Category view: list the subcategories and offer buttons to add products and
                    // subcategories.
                    CMSViewer1.Visible = false;
                    editAddProduct.Visible = true;
                    editAddSubcategory.Visible = true;
                    editCurrentProduct.Visible = false;                   
                }
                else
                {
                    // Product: Show viewer with product detail
                    CMSRepeater1.Visible = false;
                    // Product view: show the detail viewer and edit the current product; adding is
                    // not offered under a product.
                    CMSViewer1.Visible = true;
                    editAddProduct.Visible = false;
                    editAddSubcategory.Visible = false;
                    editCurrentProduct.Visible = true;
                }
            }
        }

        protected override void OnInit(EventArgs e)
        {
            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            //
            InitializeComponent();
            base.OnInit(e);
        }

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.Load += new System.EventHandler(this.Page_Load);
        }
    }
}
