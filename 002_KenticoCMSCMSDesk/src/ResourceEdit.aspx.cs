/*
 * Creates or edits one CMS.Resource record, chosen by the integer id query parameter; 0 or a
 * missing id means a new record. Page_Load checks Read rights and localizes the labels. On the
 * first request for an existing record, it loads the record's fields through DataClass.
 * btnOK_Click checks Create or Modify rights and validates that both names are filled and that no
 * other record uses the code name. It then inserts or updates over one opened connection and emits
 * a tree-refresh script. The URL box stays enabled only while the tools-menu checkbox is checked.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Data;

using Kentico.CMS.DataEngine;
using Kentico.CMS.TreeEngine;
using Kentico.CMS.MetadataEngine;

namespace Kentico.CMS.CMSDesk
{
    public class ResourceEdit : Page
    {
        #region "Variables"

        /// <summary>
        /// ID of the record being edited, with 0 meaning insert; it is reread from the query string
        /// on every request, so it stays 0 even after an insert.
        /// </summary>
        protected int resourceID = 0;

        protected Label lblHeader;
        protected Label lblError;
        protected Label lblInfo;
        protected Label lblResourceID;
        protected Label lblResourceIDValue;
        protected Label lblResourceDisplayName;
        protected TextBox txtResourceDisplayName;
        protected Label lblResourceName;
        protected TextBox txtResourceName;
        protected Button btnOK;
        protected Button btnCancel;
        protected Literal ltlScript;
        protected CheckBox chkShowInToolsMenu;
        protected Label lblResourceURL;
        protected TextBox txtResourceURL;
        protected Label lblShowInToolsMenu;

        #endregion


        #region "Page events"

        private void Page_Init(object sender, EventArgs e)
        {
            this.InitializeComponent();
        }

        private void Page_Load(object sender, EventArgs e)
        {
            if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Read"))
            {
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Read");
                return;
            }
           
            GeneralConnection cn = null;
            DataClass dataClass = null;


            // Appending an empty string makes a missing parameter (null) and an empty one both
            // count as no id; a non-numeric id makes int.Parse throw.
            if (Convert.ToString(this.Request.QueryString["id"]) + "" != "")
            {
                resourceID = int.Parse(Convert.ToString(this.Request.QueryString["id"]));
            }
            else
            {
                resourceID = 0;
            }
            
            // Messages are hidden on every request and shown again only by btnOK_Click, so results
            // from an earlier postback do not stay visible.
            this.lblError.Text = "";
            this.lblError.Visible = false;
            this.lblInfo.Text = "";
            this.lblInfo.Visible = false;
            this.lblHeader.Text = ResMan.GetString("ResourceEdit.Header");
            this.lblResourceID.Text = ResMan.GetString("ResourceEdit.ResourceID");
            this.lblResourceName.Text = ResMan.GetString("ResourceEdit.ResourceName");
            this.lblResourceDisplayName.Text = ResMan.GetString("ResourceEdit.ResourceDisplayName");            
            this.lblShowInToolsMenu.Text = ResMan.GetString("ResourceEdit.ShowInToolsMenu");            
            this.lblResourceURL.Text = ResMan.GetString("ResourceEdit.ResourceURL");
            this.btnOK.Text = ResMan.GetString("ResourceEdit.OK");
            this.btnCancel.Text = ResMan.GetString("ResourceEdit.Cancel");

            // On postbacks the checkbox already holds its posted state here, so the URL box
            // follows it before any click handler runs.
            txtResourceURL.Enabled = this.chkShowInToolsMenu.Checked;            

            // Only the first GET of an existing record reads the database; on postbacks the posted
            // text box values are kept, so user edits are not overwritten.
            if (!Page.IsPostBack && resourceID != 0)
            {
                cn = new GeneralConnection(Functions.GetConnectionString());
                dataClass = new DataClass("CMS.Resource", resourceID, cn);

                txtResourceName.Text = Convert.ToString(dataClass.GetValue("ResourceName"));
                txtResourceDisplayName.Text = Convert.ToString(dataClass.GetValue("ResourceDisplayName"));
                lblResourceIDValue.Text = Convert.ToString(dataClass.GetValue("ResourceID"));
                txtResourceURL.Text = Convert.ToString(dataClass.GetValue("ResourceURL"));
                chkShowInToolsMenu.Checked = Convert.ToBoolean(dataClass.GetValue("ShowInToolsMenu"));
                txtResourceURL.Enabled = this.chkShowInToolsMenu.Checked;
            }
            else
            {
                lblResourceIDValue.Text = ResMan.GetString("EditResource.NoResourceIDValue");
            }
        }

        #endregion

        #region "Event handling"

        private void btnOK_Click(object sender, EventArgs e)
        {
            // A new record needs Create rights and an existing one needs Modify rights; the method
            // returns after the redirect call, so nothing is saved.
            if (resourceID == 0)
            {
                if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Create"))
                {
                    Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Create");
                    return;
                }
            }
            else
            {
                if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Modify"))
                {
                    Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Modify");
                    return;
                }
            }
            String errorMessage = "";
            GeneralConnection cn = null;
            // A single parameter row: name in column 0, value in column 1, column 2 left null.
            String[,] parameters = new String[1, 3];
            DataRow row = null;
            DataSet tableData = null;
            String infoMessage = null;
            DataClass dataClass = null;

            // Validation - Resource name
            if (Convert.ToString(txtResourceName.Text.Trim()) + "" == "")
            {
                // Each error ends with a space, so both empty-name messages can show together in
                // one label.
                errorMessage = errorMessage + ResMan.GetString("ResourceEdit.ErrorEmptyResourceName") + " ";
            }

            if (Convert.ToString(txtResourceDisplayName.Text.Trim()) + "" == "")
            {
                errorMessage = errorMessage + ResMan.GetString("ResourceEdit.ErrorEmptyResourceDisplayName") + " ";
            }

            // Check if the resource name is unique
            if ((Convert.ToString(errorMessage) + "") == "")
            {
                // The uniqueness query runs only when both names passed the empty checks, so an
                // empty name never reaches the database.
                parameters[0, 0] = "@ResourceName";
                parameters[0, 1] = txtResourceName.Text.Trim();

                cn = new GeneralConnection(Functions.GetConnectionString());
                // The connection is opened explicitly and stays open through the lookup and the
                // insert or update, then is closed at the end of this block.
                cn.DataConnection.Open();

                
                tableData = cn.ExecuteQuery("CMS.Resource.SelectByResourceName", parameters);

                if (resourceID == 0)
                {
                    // For a new record, any row with the same name is a conflict.
                    if (tableData.Tables[0].Rows.Count > 0)
                    {
                        errorMessage = errorMessage + ResMan.GetString("ResourceEdit.ErrorExistingResourceName") + " ";
                    }

                }
                else
                {
                    // For an existing record its own row is allowed, and each other row with the
                    // name adds one message; editing ID 5 while IDs 5 and 8 share the name gives
                    // one message, from row 8.
                    foreach (DataRow rowLoopVariable in tableData.Tables[0].Rows)
                    {
                        row = rowLoopVariable;
                        if (Convert.ToInt32(row["ResourceID"]) != resourceID)
                        {
                            errorMessage = errorMessage + ResMan.GetString("ResourceEdit.ErrorExistingResourceName") + " ";
                        }
                    }
                }
                // Save the resource
                if ((Convert.ToString(errorMessage) + "") == "")
                {
                    // Saving happens only if every check passed; otherwise errorMessage goes to
                    // lblError below.
                    if (resourceID == 0)
                    {                        
                        dataClass = new DataClass("CMS.Resource", cn);
                        dataClass.SetValue("ResourceName", txtResourceName.Text);
                        dataClass.SetValue("ResourceDisplayName", txtResourceDisplayName.Text);
                        dataClass.SetValue("ShowInToolsMenu", chkShowInToolsMenu.Checked);
                        dataClass.SetValue("ResourceURL", txtResourceURL.Text);                        
                        dataClass.Insert();

                        // Clear the fields so user cannot click save again
                        txtResourceName.Text = "";
                        txtResourceDisplayName.Text = "";
                        chkShowInToolsMenu.Checked = false;
                        txtResourceURL.Text = "";

                        infoMessage = ResMan.GetString("ResourceEdit.ChangesInserted");
                        
                        // Emits a call to the client function RefreshTreeAfterInsert, rendered
                        // with this response after the new record is inserted.
                        this.ltlScript.Text = "<script language=\"javascript\">";                        
                        this.ltlScript.Text += " RefreshTreeAfterInsert(); ";
                        this.ltlScript.Text += "</script>";
                    }
                    else
                    {                        
                        // The constructor with an ID reads the existing row, as in Page_Load; all
                        // four edited fields are then overwritten and written back by Update.
                        dataClass = new DataClass("CMS.Resource", resourceID, cn);
                        dataClass.SetValue("ResourceName", txtResourceName.Text);
                        dataClass.SetValue("ResourceDisplayName", txtResourceDisplayName.Text);
                        dataClass.SetValue("ShowInToolsMenu", chkShowInToolsMenu.Checked);                        
                        dataClass.SetValue("ResourceURL", txtResourceURL.Text);
                        dataClass.Update();

                        infoMessage = ResMan.GetString("ResourceEdit.ChangesSaved");                                             
                        
                        this.ltlScript.Text = "<script language=\"javascript\">";
                        this.ltlScript.Text += " RefreshTree(); ";
                        this.ltlScript.Text += "</script>";
                    }
                }
                // Close runs only on the path that opened the connection, inside the validation
                // block.
                cn.DataConnection.Close();
            }

            // Each label is shown only for non-empty text; Page_Load hid both at the start of this
            // request.
            if (Convert.ToString(errorMessage) + "" != "")
            {
                this.lblError.Text = errorMessage;
                this.lblError.Visible = true;
            }
            if (Convert.ToString(infoMessage) + "" != "")
            {
                this.lblInfo.Text = infoMessage;
                this.lblInfo.Visible = true;
            }
        }

        /// <summary>
        /// Emits a call to the client Cancel function; nothing is saved.
        /// </summary>
        private void btnCancel_Click(object sender, EventArgs e)
        {            
            this.ltlScript.Text = "<script language=\"javascript\">";
            this.ltlScript.Text += " Cancel(); ";
            this.ltlScript.Text += "</script>";
        }

        /// <summary>
        /// Applies the same rule as Page_Load: the URL box is enabled only while the checkbox is
        /// checked.
        /// </summary>
        private void chkShowInToolsMenu_CheckedChanged(object sender, EventArgs e)
        {
            this.txtResourceURL.Enabled = this.chkShowInToolsMenu.Checked;
        }

        #endregion

        #region "Web Form Designer generated code"

        /// <summary>
        /// InitializeComponent runs before base.OnInit, so the Load, Click and CheckedChanged
        /// handlers are attached before the page raises them.
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            this.InitializeComponent();
            base.OnInit(e);
        }

        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
            this.Load += new EventHandler(this.Page_Load);
            this.btnOK.Click += new EventHandler(this.btnOK_Click);
            this.btnCancel.Click += new EventHandler(this.btnCancel_Click);
            this.chkShowInToolsMenu.CheckedChanged += new EventHandler(this.chkShowInToolsMenu_CheckedChanged);
        }

        #endregion
    }
}
