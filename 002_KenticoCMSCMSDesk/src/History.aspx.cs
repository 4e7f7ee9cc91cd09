/*
 * Shows and manages the version history of one document. Page_Load resolves the document from
 * idpath and culture and fills localized texts. If the document is missing in that culture but
 * exists in another, it redirects to NewCultureVersion.aspx. After a read-permission check it
 * restricts QueryDataGrid1 to rows of that node, or hides the grid when the document's class has
 * versioning turned off. DeleteItem destroys a single version and btnDestroyHistory_Click destroys
 * the node's whole history. Both require Destroy permission on the node and reload the same URL
 * afterwards. QueryDataGrid1_DataBind attaches a client confirmation to each row's delete button.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

using Kentico.CMS.CMSControls;
using Kentico.CMS.DataEngine;
using Kentico.CMS.TreeEngine;
using TreeNode = Kentico.CMS.TreeEngine.TreeNode;
 
namespace Kentico.CMS.CMSDesk
{
	public class History : Page
    {
	    public History() 
        {
        }

        #region "Variables"
        
        /// <summary>
        /// Localized hint texts, filled on every load from the resource manager.
        /// </summary>
        protected string viewHint = null;
        protected string rollbackHint = null;

        protected Label lblError;
        protected Literal ltlConfirmScript;
        protected Button btnDestroyHistory;
        /// <summary>
        /// Used as the tooltip of each row's delete button in QueryDataGrid1_DataBind.
        /// </summary>
        protected string destroyHint;
        /// <summary>
        /// Set by Page_Load to the resolved document's ID path; btnDestroyHistory_Click relies on
        /// it because Load runs before click handlers.
        /// </summary>
        protected string idpath;

        protected bool allowRollback = true;

        protected Label lblHeader;
        protected QueryDataGrid QueryDataGrid1;
        protected Label lblInfo;
        #endregion


    	private void Page_Init(Object sender, EventArgs e)
        {
            InitializeComponent();
        }
        
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            Load += this.Page_Load;
            QueryDataGrid1.DeleteCommand += this.DeleteItem;
            QueryDataGrid1.ItemDataBound += this.QueryDataGrid1_DataBind;
            btnDestroyHistory.Click += this.btnDestroyHistory_Click;
        }
        

        /// <summary>
        /// Read-only accessor for allowRollback, which the shown code never changes from true.
        /// </summary>
        public bool allowRollbackString
        {
            get
            {
                return allowRollback;
            }
        }

        private void Page_Load(Object sender, EventArgs e)
        {
            // Empty when the parameter is missing, because String.Concat turns null into "".
            idpath = String.Concat("", Request.QueryString["idpath"], "");
            string culture = String.Concat("", Request.QueryString["culture"], "");

            TreeNode node = null;
            TreeProvider tree = Functions.GetTreeProvider();

            int nodeID = 0;

            if (String.Concat(culture, "") != "")
            {
                // A culture given in the query string is stored in the session, so it carries over
                // to later pages of the same user.
                Page.Session["CMSPreferredCulture"] = culture;
            }

            lblError.Text = "";

            lblHeader.Text = ResMan.GetString("History.Header"); 

            viewHint = ResMan.GetString("History.ViewHint");
            rollbackHint = ResMan.GetString("History.RollbackHint");
            destroyHint = ResMan.GetString("History.DestroyHint");
            // Places the destroy confirmation text in a hidden input with id confirmationText,
            // where client script can read it.
            ltlConfirmScript.Text = "<input type=\"hidden\" id=\"confirmationText\" value=\"" + ResMan.GetString("RecycleBin.ConfirmDestroy") + "\">";

            btnDestroyHistory.Text = ResMan.GetString("History.DestroyHistory");

            if (!Page.IsPostBack)
            {
                // Attributes are kept in view state, so adding the confirmation only on the first
                // load still keeps it on postbacks.
                btnDestroyHistory.Attributes.Add("onclick", "return confirm('" + ResMan.GetString("History.ConfirmHistoryDestroy") + "');");
            }			

            // The grid must define at least nine columns, because headers are set by position from
            // 0 to 8.
            QueryDataGrid1.Columns[0].HeaderText = ResMan.GetString("History.Action");
            QueryDataGrid1.Columns[1].HeaderText = ResMan.GetString("History.ModifiedWhen");
            QueryDataGrid1.Columns[2].HeaderText = ResMan.GetString("History.ModifiedByUserFullName");
            QueryDataGrid1.Columns[3].HeaderText = ResMan.GetString("History.VersionNumber");
            QueryDataGrid1.Columns[4].HeaderText = ResMan.GetString("History.VersionComment");
            QueryDataGrid1.Columns[5].HeaderText = ResMan.GetString("History.PublishFrom");
            QueryDataGrid1.Columns[6].HeaderText = ResMan.GetString("History.PublishTo");
            QueryDataGrid1.Columns[7].HeaderText = ResMan.GetString("History.WasPublishedFrom");
            QueryDataGrid1.Columns[8].HeaderText = ResMan.GetString("History.WasPublishedTo");

            // Get the document
            node = Functions.GetNodeByIDPathAndCulture(idpath, culture);  
            if (node == null)
            {
                // No document with such culture -> let the user create new
                node = tree.SelectSingleNode(idpath, TreePathTypeEnum.Single);
                if (node == null)
                {
                    // No document at all: the grid and the destroy button are hidden and no
                    // message is set.
                    QueryDataGrid1.Visible = false;
                    btnDestroyHistory.Visible = false;
                    return;
                }
                // The document exists, but not in the requested culture, so the user is sent to
                // create that culture version. All three values are URL-encoded.
                Response.Redirect("NewCultureVersion.aspx?idpath=" + HttpUtility.UrlEncode(idpath) + "&aliaspath=" + HttpUtility.UrlEncode(Convert.ToString(node.GetValue("aliaspath"))) + "&culture=" + HttpUtility.UrlEncode(culture));
                return;
            }
            else
            {
                // The ID path is replaced with the one stored on the node, which later handlers
                // then use.
                idpath = Convert.ToString(node.GetValue("idpath"));
                nodeID = Convert.ToInt32(node.GetValue("NodeID"));

                // Check Read permission for node
                if (!(Functions.IsAuthorizedPerResource("CMS.Content", "Read") | Functions.IsAuthorizedPerNode(idpath, TreePathTypeEnum.Single, NodePermissionsEnum.Read)))
                {
                    // Read access on either the CMS.Content resource or the node is enough. The |
                    // runs both checks before the redirect is decided.
                    Functions.RedirectToAccessDenied(idpath, "Read (history.aspx)");
                    return;
                }
            }
            
            // Hide grid and delete button for node type which does not support version history
            if (!Convert.ToBoolean(Functions.GetClassDRValue(Convert.ToInt32(node.GetValue("ClassID")), "UseVersioning")))                      
            {
                // Classes with UseVersioning off show an information label in place of the grid
                // and the button.
                QueryDataGrid1.Visible = false;
                lblInfo.Visible = true;
                lblError.Visible = false;
                btnDestroyHistory.Visible = false;
                lblInfo.Text = ResMan.GetString("Lock.InfoDocumentDoesNotSupportVersioning");
                return;
            }
            
            // Without this filter the grid query is not limited to this document's versions.
            QueryDataGrid1.WhereCondition = " NodeID = " + nodeID.ToString();            
        }
        
        /// <summary>
        /// Handles a grid delete command. The command argument carries the VersionHistoryID of the
        /// row, which must parse as an integer.
        /// </summary>
        public void DeleteItem(Object sender, DataGridCommandEventArgs e)
        {
            // Create connections
            TreeProvider tree = Functions.GetTreeProvider();

            int VersionHistoryID = int.Parse(Convert.ToString(e.CommandArgument));

            // Create bject classes from DB
            DataClass tableObj = new DataClass("cms.versionhistory", VersionHistoryID, tree.Connection);
            
            VersionManager versionManager = new VersionManager(tree);

            // The owning node is found through the version row's NodeID, so permission is checked
            // against the document that holds this version.
            TreeNode node = tree.SelectSingleNode(Convert.ToInt32(tableObj.GetValue("NodeID")));
            string idpath = Convert.ToString(node.GetValue("IDPath"));
            
            // Destroy needs node-level permission; unlike the read check, a resource-level
            // permission is not accepted here.
            if (!Functions.IsAuthorizedPerNode(idpath, TreePathTypeEnum.Single, NodePermissionsEnum.Destroy))
            {
                lblError.Text = ResMan.GetString("History.ErrorNotAllowedToDestroy");
                return;
            }

            versionManager.DestroyVersion(VersionHistoryID);
            
            // Redirecting to the same URL reloads the page, so the grid no longer shows the
            // destroyed version.
            Response.Redirect(Page.Request.Url.ToString());
        }

        /// <summary>
        /// Only data rows (Item and AlternatingItem) get the handlers; header and footer rows have
        /// no btnDelete.
        /// </summary>
        private void QueryDataGrid1_DataBind(Object sender, DataGridItemEventArgs e)
        {
            if ((e.Item.ItemType == ListItemType.Item) | (e.Item.ItemType == ListItemType.AlternatingItem))
            {
                ImageButton btnDelete;

                btnDelete = (ImageButton)e.Item.Cells[0].FindControl("btnDelete");
                // Returning the client confirmation result lets the user cancel the postback
                // before the version is destroyed.
                btnDelete.Attributes.Add("OnClick", "return ConfirmDestroy();");
                btnDelete.Attributes.Add("title", destroyHint);
                
            }
        }

        private void btnDestroyHistory_Click(Object sender, EventArgs e)
        {
            // Uses the idpath that Page_Load set during this postback; Page_Load returns early on
            // some paths, and idpath then still holds the raw query value.
            if (!Functions.IsAuthorizedPerNode(idpath, TreePathTypeEnum.Single, NodePermissionsEnum.Destroy))
            {
                lblError.Text = ResMan.GetString("History.ErrorNotAllowedToDestroy");
                return;
            }
            
            // Create bject classes from DB
            TreeNode node = Functions.GetTreeProvider().SelectSingleNode(idpath, TreePathTypeEnum.Single);

            // If the node has disappeared in the meantime, nothing is destroyed and the page stays
            // as it is.
            if (node != null)
            {
                int nodeID = Convert.ToInt32(node.GetValue("NodeID"));
                // Create bject classes from DB
                VersionManager versionManager = new VersionManager(Functions.GetTreeProvider());
                versionManager.DestroyNodeHistory(nodeID);
                // Reloads the same URL, so the emptied history is shown.
                Response.Redirect(Page.Request.Url.ToString());
            }
        }

        /// <summary>
        /// Wires the Load, grid and button handlers during initialization, before the events fire.
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            InitializeComponent();
            base.OnInit(e);
        }
	}
}
