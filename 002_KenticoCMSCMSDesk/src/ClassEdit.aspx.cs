/*
 * Creates or edits one class record, whose stored name is the application name and the class name
 * joined by a dot. Page_Load reads the id and applicationid query values on every request. On the
 * first request it fills the form from the existing class row or from the owning application, and
 * fills the workflow list through LoadWorkflows. btnOK_Click validates the input, rejects a name
 * already used by another class, then inserts or updates the row. On a rename it also moves the
 * class's metadata folder and icons and regenerates two stored queries under the new name; cached
 * metadata is then cleared and a client script refreshes the tree.
 */
using System;
using System.Data;
using System.IO;
using System.Web.UI.WebControls;
using Microsoft.VisualBasic;

namespace Kentico.CMS.CMSDesk
{
    public partial class ClassEdit : System.Web.UI.Page
    {
        /// <summary>
        /// Set from the applicationid query value on every load, 0 when absent; stored as the new
        /// class's ApplicationID and reused in the Cancel redirect.
        /// </summary>
        protected int ApplicationID = 0;

        protected System.Web.UI.WebControls.Label lblIsCoupledClass;
        protected System.Web.UI.WebControls.CheckBox chkIsCoupledClass;
        protected System.Web.UI.WebControls.Label lblApplicationName;
        protected System.Web.UI.WebControls.Label lblUseVersioningAndWorkflow;
        protected System.Web.UI.WebControls.DropDownList drpWorkflow;
        protected System.Web.UI.WebControls.CheckBox chkUseVersioning;
        protected System.Web.UI.WebControls.Label lblWorkflow;


        /// <summary>
        /// Set from the id query value on every load; 0 means the page creates a new class, any
        /// other value edits that class.
        /// </summary>
        protected int ClassID = 0;

        protected System.Web.UI.WebControls.Label lblHeader;
        protected System.Web.UI.WebControls.Label lblError;
        protected System.Web.UI.WebControls.Label lblInfo;
        protected System.Web.UI.WebControls.Label lblClassID;
        protected System.Web.UI.WebControls.Label lblClassIDValue;

        protected System.Web.UI.WebControls.Label lblClassDisplayName;
        protected System.Web.UI.WebControls.TextBox txtClassDisplayName;

        protected System.Web.UI.WebControls.Label lblClassName;
        protected System.Web.UI.WebControls.TextBox txtClassName;

        protected System.Web.UI.WebControls.Button btnOK;
        protected System.Web.UI.WebControls.Button btnCancel;

        protected System.Web.UI.WebControls.Literal ltlScript;


        #region "Page events"

        private void InitializeComponent()
        {
            this.Load += new System.EventHandler(this.Page_Load);
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            this.chkUseVersioning.CheckedChanged += new System.EventHandler(this.chkUseVersioning_CheckedChanged);
        }

        private void Page_Init(object sender, System.EventArgs e)
        {
            InitializeComponent();
        }

        private void Page_Load(object sender, System.EventArgs e)
        {
            if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Read"))
            {
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Read");
                return;
            }

            Kentico.CMS.DataEngine.GeneralConnection holder_GC = null;
            Kentico.CMS.DataEngine.DataClass DC = null;

            // Concatenating with "" treats a missing query value as empty; a non-numeric value
            // makes Int32.Parse throw before the form is built.
            if (("" + Request.QueryString["id"] + "") != "")
            {
                ClassID = Int32.Parse("" + Request.QueryString["id"]);
            }
            else
            {
                ClassID = 0;
            }

            if (("" + Request.QueryString["applicationid"] + "") != "")
            {
                ApplicationID = Int32.Parse("" + Request.QueryString["applicationid"]);
            }
            else
            {
                ApplicationID = 0;
            }

            // Messages are hidden at the start of every request so text from an earlier postback
            // does not linger; btnOK_Click runs after Page_Load and sets them again.
            lblError.Text = "";
            lblError.Visible = false;
            lblInfo.Text = "";
            lblInfo.Visible = false;

            lblHeader.Text = ResMan.GetString("ClassEdit.Header");
            lblClassID.Text = ResMan.GetString("ClassEdit.ClassID");
            lblClassName.Text = ResMan.GetString("ClassEdit.ClassName");
            lblClassDisplayName.Text = ResMan.GetString("ClassEdit.ClassDisplayName");
            lblIsCoupledClass.Text = ResMan.GetString("ClassEdit.IsCoupledClass");
            btnOK.Text = ResMan.GetString("ClassEdit.OK");
            btnCancel.Text = ResMan.GetString("ClassEdit.Cancel");

            lblUseVersioningAndWorkflow.Text = ResMan.GetString("ClassEdit.UseVersioningAndWorkflow");
            lblWorkflow.Text = ResMan.GetString("ClassEdit.Workflow");

            if ((!this.Page.IsPostBack) && (ClassID != 0))
            {
                holder_GC = new Kentico.CMS.DataEngine.GeneralConnection(Functions.GetConnectionString());
                DC = new Kentico.CMS.DataEngine.DataClass("CMS.Class", ClassID, holder_GC);

                // Example: a stored name "Shop.Product.Item" gives application "Shop" and, because
                // the second split stops at two parts, class name "Product.Item". A name with no
                // dot makes the [1] index throw.
                lblApplicationName.Text = Convert.ToString(DC.GetValue("ClassName")).Split('.')[0];
                txtClassName.Text = Convert.ToString(DC.GetValue("ClassName")).Split(new char[] { '.' }, 2)[1];
                txtClassDisplayName.Text = Convert.ToString(DC.GetValue("ClassDisplayName"));
                lblClassIDValue.Text = Convert.ToString(DC.GetValue("ClassID"));
                chkIsCoupledClass.Checked = Convert.ToBoolean(DC.GetValue("IsCoupledClass"));

                // The workflow list is enabled only with versioning on; otherwise 0 is passed, so
                // the workflow named default is preselected.
                chkUseVersioning.Checked = Convert.ToBoolean(DC.GetValue("UseVersioning"));
                if (chkUseVersioning.Checked == true)
                {
                    drpWorkflow.Enabled = true;
                    LoadWorkflows(Convert.ToInt32(DC.GetValue("WorkflowID")));
                }
                else
                {
                    drpWorkflow.Enabled = false;
                    LoadWorkflows(0);
                }
            }

            // A new class starts with versioning on and the default workflow preselected.
            if ((!this.Page.IsPostBack) && (ClassID == 0))
            {
                LoadWorkflows(0);
                chkUseVersioning.Checked = true;
                drpWorkflow.Enabled = true;
                lblClassIDValue.Text = ResMan.GetString("EditClass.NoClassIDValue");

                // the new class's name begins with its application's name
                holder_GC = new Kentico.CMS.DataEngine.GeneralConnection(Functions.GetConnectionString());
                DC = new Kentico.CMS.DataEngine.DataClass("CMS.Application", ApplicationID, holder_GC);
                // When no application row matches, the label stays empty, so a saved name would
                // begin with a bare dot, e.g. ".Item".
                if (!DC.IsEmpty())
                {
                    lblApplicationName.Text = Convert.ToString(DC.GetValue("ApplicationName"));
                }
            }
        }


        /// <summary>
        /// Runs after Page_Load, so ClassID, ApplicationID and the application label are already
        /// set. Creating needs Create permission and editing needs Modify.
        /// </summary>
        private void btnOK_Click(object sender, System.EventArgs e)
        {
            if (ClassID == 0)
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

            string errorMessage = "";

            Kentico.CMS.DataEngine.GeneralConnection GC = null;
            string[,] ClassParams = new String[1, 3];
            DataRow drc = null;
            DataSet dsc = null;
            string infoMessage = null;
            Kentico.CMS.DataEngine.DataClass DC = null;
            string oldClassName = null;
            string newClassName = null;

            // Trimmed text is written back to the boxes so the stored values and the redisplayed
            // form match.
            txtClassName.Text = txtClassName.Text.Trim();
            txtClassDisplayName.Text = txtClassDisplayName.Text.Trim();

            // Each failed check appends its message and a space, so all problems show together and
            // any one of them blocks saving.
            if (("" + txtClassName.Text + "") == "")
            {
                errorMessage = errorMessage + ResMan.GetString("ClassEdit.ErrorEmptyClassName") + " ";
            }
            if (("" + txtClassDisplayName.Text + "") == "")
            {
                errorMessage = errorMessage + ResMan.GetString("ClassEdit.ErrorEmptyClassDisplayName") + " ";
            }
            // InStr is 1-based and returns 0 when the space is absent, so > 0 means a space
            // anywhere in the name.
            if ((Strings.InStr(txtClassName.Text, " ")) > 0)
            {
                errorMessage = errorMessage + ResMan.GetString("ClassEdit.ErrorClassNameWithSpaces") + " ";
            }

            if (("" + errorMessage + "") == "")
            {
                ClassParams[0, 0] = "@ClassName";
                // The duplicate lookup matches the full dotted name, e.g. "Shop" + "." + "Item"
                // gives "Shop.Item".
                ClassParams[0, 1] = lblApplicationName.Text + "." + txtClassName.Text.Trim();

                GC = new Kentico.CMS.DataEngine.GeneralConnection(Functions.GetConnectionString());
                GC.DataConnection.Open();
                dsc = GC.ExecuteQuery("CMS.Class.SelectByClassName", ClassParams);
                // A new class conflicts with any row of that name. An edited class conflicts only
                // with rows of a different ClassID, so keeping its own name passes. Each
                // conflicting row appends one message.
                if (ClassID == 0)
                {
                    if (dsc.Tables[0].Rows.Count > 0)
                    {
                        errorMessage = errorMessage + ResMan.GetString("ClassEdit.ErrorExistingClassName") + " ";
                    }
                }
                else
                {
                    foreach (DataRow tempLoopVar_drc in dsc.Tables[0].Rows)
                    {
                        drc = tempLoopVar_drc;
                        if ((Convert.ToInt32(drc["ClassID"]) != ClassID))
                        {
                            errorMessage = errorMessage + ResMan.GetString("ClassEdit.ErrorExistingClassName") + " ";
                        }
                    }
                }

                if ("" + errorMessage + "" == "")
                {
                    if (ClassID == 0)
                    {
                        DC = new Kentico.CMS.DataEngine.DataClass("CMS.Class", GC);

                        DC.SetValue("ClassName", lblApplicationName.Text + "." + txtClassName.Text);
                        DC.SetValue("ClassDisplayName", txtClassDisplayName.Text);

                        // IsCoupledClass is stored as 1 or 0 here, while UseVersioning below is
                        // stored as a boolean.
                        if (chkIsCoupledClass.Checked == true)
                        {
                            DC.SetValue("IsCoupledClass", 1);
                        }
                        else
                        {
                            DC.SetValue("IsCoupledClass", 0);
                        }
                        DC.SetValue("ApplicationID", ApplicationID);

                        // With versioning the drop-down's selected value, a WorkflowID as text, is
                        // stored; without it WorkflowID is set to null.
                        if (chkUseVersioning.Checked == true)
                        {
                            DC.SetValue("UseVersioning", true);
                            DC.SetValue("WorkflowID", drpWorkflow.SelectedValue);
                        }
                        else
                        {
                            DC.SetValue("UseVersioning", false);
                            DC.SetValue("WorkflowID", null);
                        }

                        DC.Insert();

                        // Only the name fields and the coupled flag are reset for another new
                        // class; the versioning settings keep their values.
                        txtClassName.Text = "";
                        txtClassDisplayName.Text = "";
                        chkIsCoupledClass.Checked = false;

                        infoMessage = ResMan.GetString("ClassEdit.ChangesInserted");

                        // The emitted block calls the client function RefreshTreeAfterInsert when
                        // the response loads.
                        ltlScript.Text = "<script language=\"javascript\">";
                        ltlScript.Text = ltlScript.Text + " RefreshTreeAfterInsert(); ";
                        ltlScript.Text = ltlScript.Text + "</script>";
                    }
                    else
                    {
                        DC = new Kentico.CMS.DataEngine.DataClass("CMS.Class", ClassID, GC);
                        // The old name is read before SetValue overwrites it, for the rename
                        // handling below.
                        oldClassName = Convert.ToString(DC.GetValue("ClassName"));

                        DC.SetValue("ClassName", lblApplicationName.Text + "." + txtClassName.Text);
                        newClassName = Convert.ToString(DC.GetValue("ClassName"));

                        DC.SetValue("ClassDisplayName", txtClassDisplayName.Text);

                        if (chkIsCoupledClass.Checked == true)
                        {
                            DC.SetValue("IsCoupledClass", 1);
                        }
                        else
                        {
                            DC.SetValue("IsCoupledClass", 0);
                        }

                        // This reads the stored flag before the lines below overwrite it. When
                        // versioning is switched on or off, the class's publishing history is
                        // cleared through the cms.versionhistory.clearpublishing query.
                        if (Convert.ToBoolean(DC.GetValue("UseVersioning")) != chkUseVersioning.Checked)
                        {
                            object[,] versionParams = new object[1, 3];
                            versionParams[0, 0] = "@ClassID";
                            versionParams[0, 1] = ClassID;
                            GC.ExecuteQuery("cms.versionhistory.clearpublishing", versionParams);
                        }

                        if (chkUseVersioning.Checked == true)
                        {
                            DC.SetValue("UseVersioning", true);
                            DC.SetValue("WorkflowID", drpWorkflow.SelectedValue);
                        }
                        else
                        {
                            DC.SetValue("UseVersioning", false);
                            DC.SetValue("WorkflowID", null);
                        }

                        // The metadata cache is cleared after the update so later reads see the
                        // saved class.
                        DC.Update();

                        //Clear metadata
                        Kentico.CMS.MetadataEngine.MetadataProvider.ClearMetadata();

                        infoMessage = ResMan.GetString("ClassEdit.ChangesSaved");

                        ltlScript.Text = "<script language=\"javascript\">";
                        ltlScript.Text = ltlScript.Text + " RefreshTree(); ";
                        ltlScript.Text = ltlScript.Text + "</script>";

                        //Rename folder if class name is changed
                        if (oldClassName.Trim().ToLower() != newClassName.Trim().ToLower())
                        {
                            // The folder path uses only the first two dot parts of the name:
                            // "Shop.Item" maps to the metadata path plus \Shop\Item.
                            if (Directory.Exists(Functions.GetMetadataPath() + "\\" + oldClassName.Split('.')[0] + "\\" + oldClassName.Split('.')[1]))
                            {
                                Kentico.DirectoryUtilities.DirectoryHelper.MoveDirectory(Functions.GetMetadataPath() + "\\" + oldClassName.Split('.')[0] + "\\" + oldClassName.Split('.')[1], Functions.GetMetadataPath() + "\\" + newClassName.Split('.')[0] + "\\" + newClassName.Split('.')[1]);
                            }

                            //Rename icons
                            if (File.Exists(Server.MapPath("../design/icons/") + oldClassName + ".gif"))
                            {
                                // The normal icon and its _open variant are each renamed only when
                                // present, e.g. Shop.Item.gif becomes Shop.Item2.gif.
                                File.Move(Server.MapPath("../design/icons/") + oldClassName + ".gif", Server.MapPath("../design/icons/") + newClassName + ".gif");
                            }

                            if (File.Exists(Server.MapPath("../design/icons/") + oldClassName + "_open.gif"))
                            {
                                File.Move(Server.MapPath("../design/icons/") + oldClassName + "_open.gif", Server.MapPath("../design/icons/") + newClassName + "_open.gif");
                            }

                            //Set virtual query
                            Kentico.CMS.MetadataEngine.MetadataQuery metaQuery = null;

                            //selectbypath 
                            metaQuery = null;
                            // The selectbypath and searchtree queries are regenerated for the new
                            // class and stored under names prefixed with it.
                            metaQuery = Kentico.CMS.MetadataEngine.QueryGenerator.GetQuery(newClassName, Kentico.CMS.MetadataEngine.BasicQueriesEnum.SelectByPathQuery);
                            Kentico.CMS.MetadataEngine.MetadataProvider.SetQuery(newClassName + ".selectbypath", metaQuery);

                            //searchtree
                            metaQuery = Kentico.CMS.MetadataEngine.QueryGenerator.GetQuery(newClassName, Kentico.CMS.MetadataEngine.BasicQueriesEnum.SearchTreeQuery);
                            Kentico.CMS.MetadataEngine.MetadataProvider.SetQuery(newClassName + ".searchtree", metaQuery);
                        } // END RENAME                        
                    }
                    // Runs after both insert and update, so the class information cache reflects
                    // the saved class.
                    Kentico.CMS.TreeEngine.ClassInformationProvider.ClearMetadata();
                }

                GC.DataConnection.Close();
            }

            // The "" concatenation treats the null infoMessage of a failed save as empty.
            if (("" + errorMessage + "") != "")
            {
                lblError.Text = errorMessage;
                lblError.Visible = true;
            }
            if (("" + infoMessage + "") != "")
            {
                lblInfo.Text = infoMessage;
                lblInfo.Visible = true;
            }
        }


        private void btnCancel_Click(object sender, System.EventArgs e)
        {
            // Cancel emits a script that navigates the browser straight back to ClassList.aspx.
            ltlScript.Text = "<script language=\"javascript\">";
            ltlScript.Text = ltlScript.Text + " function Cancel()";
            ltlScript.Text = ltlScript.Text + " {";
            // ApplicationID is passed on only when the query actually carried applicationid;
            // otherwise the list opens with an empty value.
            string applicationIdValue = (("" + Request.QueryString["applicationid"] + "") != "") ? ApplicationID.ToString() : "";
            ltlScript.Text = ltlScript.Text + "   document.location.href='ClassList.aspx?applicationid=" + applicationIdValue + "';";
            ltlScript.Text = ltlScript.Text + " }";
            ltlScript.Text = ltlScript.Text + " Cancel(); ";
            ltlScript.Text = ltlScript.Text + "</script>";
        }


        /// <summary>
        /// Fills the drop-down with every workflow, sorted by WorkflowDisplayName, using WorkflowID
        /// as each item's value. An item is selected when its ID equals selectedWorkflowId, or,
        /// when that is 0, when its WorkflowName is default regardless of case and spaces. A later
        /// match overrides an earlier one, and with no match nothing is explicitly selected.
        /// </summary>
        private void LoadWorkflows(int selectedWorkflowId)
        {
            DataSet dsWorkflows = null;
            DataRow drWorkflows = null;

            Kentico.CMS.DataEngine.GeneralConnection GC = Functions.GetTreeProvider().Connection;
            dsWorkflows = GC.ExecuteQuery("cms.workflow.selectall", null, "", "WorkflowDisplayName");

            drpWorkflow.Items.Clear();
            foreach (DataRow tempLoopVar_drWorkflows in dsWorkflows.Tables[0].Rows)
            {
                drWorkflows = tempLoopVar_drWorkflows;
                drpWorkflow.Items.Add(new ListItem(Convert.ToString(drWorkflows["WorkflowDisplayName"]), Convert.ToInt32(drWorkflows["WorkflowID"]).ToString()));
                if ((selectedWorkflowId == Convert.ToInt32(drWorkflows["WorkflowID"])) || ((selectedWorkflowId == 0) && (Convert.ToString(drWorkflows["WorkflowName"]).ToLower().Trim() == "default")))
                {
                    // Items.Count - 1 is the index of the item just added.
                    drpWorkflow.SelectedIndex = drpWorkflow.Items.Count - 1;
                }
            }
        }

        /// <summary>
        /// Only enables or disables the drop-down; the stored setting changes when OK is clicked.
        /// </summary>
        private void chkUseVersioning_CheckedChanged(object sender, System.EventArgs e)
        {
            if (chkUseVersioning.Checked == true)
            {
                drpWorkflow.Enabled = true;
            }
            else
            {
                drpWorkflow.Enabled = false;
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
