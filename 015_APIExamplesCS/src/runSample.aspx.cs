/*
 * Code-behind for a page that runs one API example, chosen by the "example" query string
 * parameter, and shows the text it returns. OnInit calls InitializeComponent, which attaches
 * Page_Load to the Load event. Page_Load sets the header label and fills the literal with the
 * result that GetResult gets by mapping the name to a Run method.
 */
using System;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace APIExamplesCS
{
    public class runSample : System.Web.UI.Page
    {
        protected System.Web.UI.WebControls.Label lblHeader;
        protected System.Web.UI.WebControls.Literal ltlResult;

        #region "Private methods"

        private void Page_Load(object sender, System.EventArgs e)
        {
            // Get query string parameter
            string example = Request.QueryString["example"] == null ? "" : Request.QueryString["example"];

            // Show default header
            if (example == "")
            {
                // A missing parameter has already been turned into an empty string, so both cases
                // show this prompt and stop before any example runs.
                lblHeader.Text = "Please choose some example in the left menu.";
                return;
            }

            // Write the header
            lblHeader.Text = "Example: " + Server.HtmlEncode(example);

            // Write the example result
            ltlResult.Text = "<pre>" + Server.HtmlEncode(GetResult(example)) + "</pre>";
        }

        private string GetResult(string example)
        {
            // Matching ignores case, so ?example=TreeNodeInsert becomes treenodeinsert and runs
            // TreeNodeInsert.Run.
            switch (example.ToLower())
            {
                case "treeproviderselectsinglenode":
                    return TreeProviderSelectSingleNode.Run();
                case "treeproviderselectnodes":
                    return TreeProviderSelectNodes.Run();
                case "treenodeinsert":
                    return TreeNodeInsert.Run();
                case "treenodeupdate":
                    return TreeNodeUpdate.Run();
                case "treenodedelete":
                    return TreeNodeDelete.Run();
                case "contentprovidergetsinglenodecontent":
                    return ContentProviderGetSingleNodeContent.Run();
                case "treesecurityproviderisauthorizedperclass":
                    return TreeSecurityProviderIsAuthorizedPerClass.Run();
            }

            // An unrecognised name ends up here, so the page shows its header above an empty pre
            // block.
            return "";
        }

        #endregion

        #region "Web designer generated code"

        override protected void OnInit(EventArgs e)
        {
            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            //
            InitializeComponent();
            // InitializeComponent runs first, so Page_Load is attached before the base class
            // continues page initialisation.
            base.OnInit(e);
        }

        /// <summary>
        ///		Required method for Designer support - do not modify
        ///		the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.Load += new System.EventHandler(this.Page_Load);
        }

        #endregion

    }
}
