/*
 * Creates a named relationship between a main document and another chosen node. MainNodeID from
 * the query string is the fixed main node. MainNodePosition in view state decides whether it sits
 * on the left or the right side, and LoadNodeControls rebuilds both panels on every request: a
 * plain label for the main node, and a hidden ID box with a picker button for the other node.
 * GetLeftNodeID and GetRightNodeID read the two sides back from those controls. btnSwitch_Click
 * swaps the sides, keeping the chosen node in SelectedNodeID. btnOK_Click checks Modify
 * permission, validates the input, rejects duplicates, inserts the record, then redirects to the
 * page stored as ReturnPage.
 */
using System;
using System.Data;
using System.Web.UI;
using System.Web.UI.WebControls;
using HtmlControls = System.Web.UI.HtmlControls;

using Kentico.CMS.DataEngine;
using Kentico.CMS.TreeEngine;
using TreeNode = Kentico.CMS.TreeEngine.TreeNode;
using Kentico.CMS.CMSControls;

namespace Kentico.CMS.CMSDesk
{
    public class EditRelationship : Page
    {
        public EditRelationship() 
        {
        }

        #region "Variables"

        /// <summary>
        /// Main node ID from the query string, parsed again on every request, because click
        /// handlers rely on it.
        /// </summary>
        protected int mainNodeID = 0;

        protected Label lblHeader;
        protected Label lblError;
        protected Label lblInfo;
        protected Panel pnlLeftNode;
        protected Panel pnlRightNode;
        protected Button btnOK;
        protected DropDownList drpRelationshipName;
        protected Label lblLeftNode;
        protected Label lblRightNode;
        protected Label lblRelationshipName;
        protected Button btnCancel;
        protected Button btnSwitch;

        #endregion

        #region "Methods"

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
            btnOK.Click += this.btnOK_Click;
            btnCancel.Click += this.btnCancel_Click;
            btnSwitch.Click += this.btnSwitch_Click;
        }
        
        #endregion

        #region "Handling methods"

        /// <summary>
        /// Panels are cleared and rebuilt on every request, postbacks included, so the dynamic
        /// otherNodeID box exists again when its posted value is read by the click handlers.
        /// </summary>
        private void Page_Load(Object sender, EventArgs e)
        {
            Functions.RedirectExpressEdition("CMSDesk.Relationships");

            int nRelationshipNameID = 0;
            GeneralConnection cn = null;
    
            // Store the return page
            if (!Page.IsPostBack)
            {
                // The referrer is kept only from the first request. Postbacks would otherwise
                // overwrite it with this page's own URL, and OK and Cancel redirect to it.
                ViewState["ReturnPage"] = Convert.ToString(Request.UrlReferrer);
            }

            // A missing or non-numeric MainNodeID makes int.Parse throw, so this page requires the
            // parameter.
            mainNodeID = int.Parse(String.Concat("", Request.QueryString["MainNodeID"]));
    
            // Initialize labels 
            lblError.Text = "";
            lblInfo.Text = "";
            lblHeader.Text = ResMan.GetString("EditRelationship.Header"); 
            lblLeftNode.Text = ResMan.GetString("EditRelationship.lblLeftNodeName"); 
            lblRightNode.Text = ResMan.GetString("EditRelationship.lblRightNodeName"); 
            lblRelationshipName.Text = ResMan.GetString("EditRelationship.lblRelationshipName"); 
      
            // Initialize buttons
            btnOK.Text = ResMan.GetString("EditRelationship.btnOK");
            btnCancel.Text = ResMan.GetString("EditRelationship.btnCancel");
      		btnSwitch.Text = ResMan.GetString("EditRelationship.btnSwitch");

            // Get connection
            cn = new GeneralConnection(Functions.GetConnectionString());
    
            // Filled once; the list items then persist in view state. The ID passed is 0, so no
            // item is preselected here.
            if (!Page.IsPostBack)
            {
                // Fill relationship names drop-down
                FillRelationshipNames(nRelationshipNameID);
            }
    	
            // --> Node selection controls
            LoadNodeControls();

            // Select data class
            DataClass dc = new DataClass("CMS.Relationship", nRelationshipNameID, cn);  
        }

        /// <summary>
        /// Validates in order (permission, both node IDs, relationship name, no duplicate) and
        /// stops at the first failure with a message in lblError.
        /// </summary>
        private void btnOK_Click(object sender, EventArgs e)
        {
            // Check modify permission for parent node
            TreeNode mainNode = Functions.GetTreeProvider().SelectSingleNode(mainNodeID);
            string idpath = Convert.ToString(mainNode.GetValue("idpath"));
            // Either a CMS.Content Modify right or a node-level Modify right on the main node
            // allows saving.
            if (!(Functions.IsAuthorizedPerResource("CMS.Content", "Modify") | Functions.IsAuthorizedPerNode(idpath, TreePathTypeEnum.Single, NodePermissionsEnum.Modify)))
            {            
                Functions.RedirectToAccessDenied(idpath, "Modify (EditRelationship.aspx)");
                return;
            }

            // These throw if the hidden box holds no integer; it starts as "0", which is caught as
            // no node selected just below.
            int nLeftNodeID = GetLeftNodeID();
            int nRightNodeID = GetRightNodeID();
    
            // Check empty node
            if ((nLeftNodeID == 0) | (nRightNodeID == 0))
            {
                // An ID of 0 on either side means the picker was never used.
                lblError.Text = ResMan.GetString("EditRelationship.ErrorNoNodeSelected");
                return;
            }
	
            // Check empty relationship name
            if (drpRelationshipName.SelectedItem == null)
            {
                // SelectedItem is null only when the list has no items; otherwise the first item
                // counts as selected.
                lblError.Text = ResMan.GetString("EditRelationship.ErrorNoRelationshipNameSelected");
                return;
            }
	
            // Store relationship
            GeneralConnection cn = new GeneralConnection(Functions.GetConnectionString());
    
            // Item values are the RelationshipNameID numbers written by FillRelationshipNames.
            int relationshipNameID = int.Parse(drpRelationshipName.SelectedValue);
    
            // Each row holds a parameter name in column 0 and its value in column 1. The same
            // array serves the duplicate check and the insert.
            object[,] args = new object[3, 3];
            args[0, 0] = "@LeftNodeID"; 
            args[0, 1] = nLeftNodeID; 
            args[1, 0] = "@RightNodeID"; 
            args[1, 1] = nRightNodeID; 
            args[2, 0] = "@RelationshipNameID"; 
            args[2, 1] = relationshipNameID;

            // Check existing relationship
            DataSet relation = cn.ExecuteQuery("cms.relationship.selectrecord", args);
            // The same left node, right node and name triple already exists, so nothing is
            // inserted.
            if (relation.Tables[0].Rows.Count > 0)
            {
                lblError.Text = ResMan.GetString("EditRelationship.ErrorRelationshipAlreadyExists");
                return;
            }
            cn.ExecuteQuery("cms.relationship.insert", args);
            
            // Log synchronization for left node
            TreeNode leftNode = Functions.GetTreeProvider().SelectSingleNode(nLeftNodeID);
            // Synchronization is logged only for the left node, and only when it does not use
            // versioning.
            if ((leftNode != null) && !leftNode.UseVersioning)
            {
                CommonMethods.LogSynchronization(null, leftNode, "UPDATEDOC");
            }

            // Redirect to the relationships page
            Response.Redirect(Convert.ToString(ViewState["ReturnPage"]));
        }

        /// <summary>
        /// Returns without saving to the page recorded on the first load.
        /// </summary>
        private void btnCancel_Click(object sender, EventArgs e)
        {
            Response.Redirect(Convert.ToString(ViewState["ReturnPage"]));
        }

        #endregion

        #region "Support methods"

        private void FillRelationshipNames(int relationshipNameID)
        {
            GeneralConnection cn = null;
            DataSet ds = null;
            DataRow dr = null;

            // Get connection
            cn = new GeneralConnection(Functions.GetConnectionString());

            // Get the data
            ds = cn.ExecuteQuery("cms.relationshipName.selectall", null);

            // Put the data in drop-down
            foreach (DataRow currentDr in ds.Tables[0].Rows)
            {
                dr = currentDr;
                // Each item shows RelationshipDisplayName, and its value is the RelationshipNameID
                // as text.
                this.drpRelationshipName.Items.Add(new ListItem(Convert.ToString(dr["RelationshipDisplayName"]), Convert.ToInt32(dr["RelationshipNameID"]).ToString()));
            }

            // Select correct relationship name
            if (relationshipNameID != 0)
            {
                // Setting SelectedValue to an ID that is not in the list makes the drop-down
                // throw.
                this.drpRelationshipName.SelectedValue = relationshipNameID.ToString();
            }
        }

        /// <summary>
        /// Wraps the main node's NodeName in a literal; it is not editable on this page.
        /// </summary>
        private LiteralControl GetMainNode(int nodeID)
        {
            LiteralControl mainNode = new LiteralControl();

            TreeNode node = Functions.GetTreeProvider().SelectSingleNode(nodeID);

            // Insert node name and path
            mainNode.Text = Convert.ToString(node.GetValue("NodeName"));

            return mainNode;
        }

        /// <summary>
        /// Builds the other-node editor: a hidden box holding the node ID, a read-only box showing
        /// its name path, and a button that opens the node picker.
        /// </summary>
        private Panel GetOtherNode(int nodeID)
        {
            Panel otherNode = new Panel();

            TextBox tb = new TextBox();
            TextBox tbName = new TextBox();

            // The fixed ID otherNodeID is what GetLeftNodeID and GetRightNodeID look up.
            tb.ID = "otherNodeID";
            tb.Attributes.Add("style", "display:none");
            tb.Text = nodeID.ToString();

            tbName.ID = "otherNodeID_name";
            tbName.ReadOnly = true;
            tbName.Attributes.Add("style", "width:200px");

            // With ID 0 the name box stays empty; both branches add the same two boxes.
            if (nodeID != 0)
            {
                // Get node
                TreeNode n = Functions.GetTreeProvider().SelectSingleNode(nodeID);
                tbName.Text = Convert.ToString(n.GetValue("NamePath"));

                otherNode.Controls.Add(tb);
                otherNode.Controls.Add(tbName);
            }
            else
            {
                otherNode.Controls.Add(tb);
                otherNode.Controls.Add(tbName);
            }

            // The picker window gets the hidden box's client ID as targetID.
            otherNode.Controls.Add(new LiteralControl("<br><input style=\"width:155px\" class=\"FormButton\" onclick=\"window.open('SelectNodeFrameset.aspx?targetID=" + tb.ClientID + "', '_blank', 'height=500,width=600,left=100,top=50,location=no,menubar=no,resizable=yes,scrollbars=yes,status=no,titlebar=yes,toolbar=no');\" type=\"button\" value=\"" + ResMan.GetString("EditRelationship.btnSelectNode") + "\">"));

            return otherNode;
        }

        /// <summary>
        /// Example: with main node 12 on the left and 40 picked, this returns 12 and GetRightNodeID
        /// returns 40.
        /// </summary>
        public int GetLeftNodeID()
        {
            if (MainNodePosition == "left")
            {
                return mainNodeID;
            }
            else
            {
                // Panel is not a naming container, so FindControl from pnlLeftNode searches the
                // enclosing naming container and finds otherNodeID in either panel.
                TextBox tb = (TextBox)pnlLeftNode.FindControl("otherNodeID");
                return int.Parse(tb.Text);
            }
        }

        public int GetRightNodeID()
        {
            if (MainNodePosition == "left")
            {
                // Looked up through pnlLeftNode even though the box sits in the right panel here;
                // the naming-container search still reaches it.
                TextBox tb = (TextBox)pnlLeftNode.FindControl("otherNodeID");
                return int.Parse(tb.Text);
            }
            else
            {
                return mainNodeID;
            }
        }

        /// <summary>
        /// Example: main 12 on the left with 40 picked becomes SelectedNodeID 40 and position
        /// right, so after the rebuild the left side is 40 and the right side is 12.
        /// </summary>
        private void btnSwitch_Click(object sender, EventArgs e)
        {
            if (MainNodePosition == "left")
            {
                // The picked ID is read from the posted box before the panels are cleared,
                // otherwise the choice would be lost.
                SelectedNodeID = GetRightNodeID();
                MainNodePosition = "right";
            }
            else
            {
                SelectedNodeID = GetLeftNodeID();
                MainNodePosition = "left";
            }
            LoadNodeControls(); 
        }

         
        /// <summary>
        /// Defaults to "left" and stores that default on first read. Any value other than "left" is
        /// treated as right.
        /// </summary>
        protected string MainNodePosition
        {
            get
            {
                if (ViewState["MainNodePosition"] == null)
                {
                    ViewState["MainNodePosition"] = "left";
                }
                return Convert.ToString(ViewState["MainNodePosition"]);
            }
            set
            {
                ViewState["MainNodePosition"] = value;
            }
        }

        /// <summary>
        /// Defaults to 0, meaning no node picked. It is only changed by btnSwitch_Click; picks made
        /// otherwise travel in the posted box.
        /// </summary>
        protected int SelectedNodeID
        {
            get
            {
                if (ViewState["SelectedNodeID"] == null)
                {
                    ViewState["SelectedNodeID"] = 0;
                }
                return Convert.ToInt32(ViewState["SelectedNodeID"]);
            }
            set
            {
                ViewState["SelectedNodeID"] = value;
            }
        }
        
        private void LoadNodeControls()
        {
            // Clearing first keeps the panels from holding two otherNodeID boxes after a switch in
            // the same request.
            pnlLeftNode.Controls.Clear();
            pnlRightNode.Controls.Clear();

            if (MainNodePosition == "left")
            {
                // Main node in the left panel and selected node in the right panel.
                pnlLeftNode.Controls.Add(GetMainNode(mainNodeID));
                pnlRightNode.Controls.Add(GetOtherNode(SelectedNodeID));
            }
            else
            {
                // Main node in the right panel and selected node in the left panel.
                pnlLeftNode.Controls.Add(GetOtherNode(SelectedNodeID));
                pnlRightNode.Controls.Add(GetMainNode(mainNodeID));
            }
        }

        /// <summary>
        /// Wires the Load and button handlers during initialization, so they exist before those
        /// events fire.
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            InitializeComponent();
            base.OnInit(e);
        }


        #endregion
}
}
