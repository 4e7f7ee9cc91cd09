using System;
using System.Web;
using System.Data;
using System.Text;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

using Kentico.CMS.Forums;
using Kentico.CMS.DataEngine;
using Microsoft.VisualBasic;
using Kentico.CMS.TreeEngine;
using TreeNode = Kentico.CMS.TreeEngine.TreeNode;

namespace Kentico.CMS.CMSDesk
{
    /// <summary>
    /// Summary description for ForumEdit.
    /// </summary>
    public class ForumEdit : Page
    {
        #region "Constants"
        private readonly string mPageResourcesPrefix = "ForumEdit.";
        #endregion

        #region "Variables"
        private Forum mForum = null;
        private bool mShowForm = true;
        private Kentico.CMS.Forums.ForumFunctions.SelectionTypeEnum mSelectionType;
        #endregion

        #region "Controls"
        protected System.Web.UI.WebControls.Label lblHeader;
        protected System.Web.UI.WebControls.Label lblInfo;
        protected System.Web.UI.WebControls.Label lblError;
        protected System.Web.UI.WebControls.Label lblForumID;
        protected System.Web.UI.WebControls.Label lblForumIDValue;
        protected System.Web.UI.WebControls.Label lblForumGroupID;
        protected System.Web.UI.WebControls.Label lblForumGroupIDValue;
        protected System.Web.UI.WebControls.Label lblForumDisplayName;
        protected System.Web.UI.WebControls.TextBox txtForumDisplayName;
        protected System.Web.UI.WebControls.Label lblForumCodeName;
        protected System.Web.UI.WebControls.TextBox txtForumCodeName;
        protected System.Web.UI.WebControls.Label lblForumDescription;
        protected System.Web.UI.WebControls.TextBox txtForumDescription;
        protected System.Web.UI.WebControls.Button btnOK;
        protected System.Web.UI.WebControls.Button btnCancel;
        protected System.Web.UI.WebControls.Label lblForumSendEmailsTo;
        protected System.Web.UI.WebControls.TextBox txtForumSendEmailsTo;
        protected System.Web.UI.WebControls.CheckBox cbForumDisplayEmails;
        protected System.Web.UI.WebControls.CheckBox cbForumRequireEmail;
        protected System.Web.UI.WebControls.CheckBox cbForumOpen;
        protected System.Web.UI.WebControls.CheckBox cbForumModerated;
        protected System.Web.UI.WebControls.Literal ltlScript;
        #endregion

        #region "Properties"

        /// <summary>
        /// Lazily creates an empty forum bound to a fresh connection, so reading this property
        /// makes mForum non-null; code that tests mForum for null after using it will never see
        /// null.
        /// </summary>
        protected Forum CurrentForum
        {
            get
            {
                if (mForum == null)
                {
                    mForum = new Forum(new Kentico.CMS.DataEngine.GeneralConnection(Functions.GetConnectionString()));
                }
                return (mForum);
            }
        }


        /// <summary>
        /// Identifier of the forum being edited, kept in view state so it survives the postback of
        /// the OK button; 0 means a new forum is being inserted.
        /// </summary>
        protected int StateID
        {
            get
            {
                if (ViewState["StateID"] == null)
                {
                    return 0;
                }
                else
                {
                    return Convert.ToInt32(ViewState["StateID"]);
                }
            }
            set
            {
                ViewState["StateID"] = value;
            }
        }


        /// <summary>
        /// Explicit tree path of the forum node, or of its parent group when inserting; empty when
        /// the forum is not kept in the document tree.
        /// </summary>
        protected string StateIDPath
        {
            get
            {
                if (ViewState["StateIDPath"] == null)
                {
                    return "";
                }
                else
                {
                    return Convert.ToString(ViewState["StateIDPath"]);
                }
            }
            set
            {
                ViewState["StateIDPath"] = value;
            }
        }
        #endregion

        #region "Web Form Designer generated code"
        private System.Object designerPlaceholderDeclaration;

        override protected void OnInit(EventArgs e)
        {
            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            //
            InitializeComponent();
            base.OnInit(e);
        }

        /// <summary>
        ///		Required method for Designer support - do not modify
        ///		the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.Load += new System.EventHandler(this.Page_Load);
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
        }
        #endregion

        private void Page_Init(object sender, System.EventArgs e)
        {
            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            //
            InitializeComponent();
        }

        /// <summary>
        /// Form values are filled only on the first request; on postback the posted control values
        /// must survive, so nothing is reloaded here.
        /// </summary>
        private void Page_Load(object sender, System.EventArgs e)
        {
            if (!this.IsPostBack)
            {
                // ProcessRequestQuery must run before SetFormValues because it sets
                // mSelectionType, which SetFormValues switches on.
                this.SetFormValues(this.ProcessRequestQuery());
                this.ViewState["SelectionType"] = this.mSelectionType;
                // Runs after SetFormValues because it reads mShowForm and the error text that
                // SetFormValues sets.
                this.SetFormInitialState();
            }
        }

        /// <summary>
        /// Validates the names, then inserts or updates either a tree node or a database row, and
        /// finally always returns to the listing with the info or error message.
        /// </summary>
        private void btnOK_Click(object sender, System.EventArgs e)
        {
            string validationResult = "";
            string info = "";
            
            // Validation of input data
            validationResult = this.ValidateAndNormalizeFormValues();
            
            // Appending "" treats a null result the same as an empty one, meaning validation
            // passed.
            if (validationResult + "" == "")
            {
                // Save changes;
                this.mForum = this.CurrentForum;

                if (this.ViewState["SelectionType"] != null)
                {
                    this.mSelectionType = (Kentico.CMS.Forums.ForumFunctions.SelectionTypeEnum)this.ViewState["SelectionType"];
                }

                // Decide inserting new node (new page) to the tree, or inserting into the db
                // or updating the whole node, or updating the db only
                if (this.mSelectionType == Kentico.CMS.Forums.ForumFunctions.SelectionTypeEnum.ByIDPath)
                {
                    // Form values are copied before the insert/update test so that ForumID becomes
                    // StateID; a new forum has StateID 0.
                    this.LoadFormToObject();
                    TreeProvider newTree = null;
                    TreeNode newNode = null;
                    newTree = Functions.GetTreeProvider();

                    if (mForum.ForumID == 0)
                    {
                        // Insert a new forum to the tree
                        newNode = new TreeNode("CMSForums.Forum", newTree);
                        this.LoadObjectToNode(ref newNode);
                        // Insert places the new node under the group node found at StateIDPath;
                        // Update then stores the column values set on the node.
                        newNode.Insert(this.StateIDPath, TreePathTypeEnum.Explicit);
                        newNode.Update();
                        info = this.DoAfterInsert();
                    }
                    else
                    {
                        // Update the whole node in the tree
                        newNode = newTree.SelectSingleNode(this.StateIDPath, TreePathTypeEnum.Explicit, "CMSForums.Forum");
                        this.LoadObjectToNode(ref newNode);
                        newNode.Update();
                        info = this.DoAfterUpdate();
                    }
                }
                else
                {
                    // mSelectionType is restored from view state, so this database branch is
                    // taken for forums that are not kept in the document tree.
                    if (this.StateID == 0)
                    {
                        // Insert new data to the db
                        this.LoadFormToObject();
                        this.mForum.Insert();
                        info = this.DoAfterInsert();
                    }
                    else
                    {
                        // Update data in the db
                        this.mForum.SelectData(this.StateID);
                        this.LoadFormToObject();
                        this.mForum.Update();
                        info = this.DoAfterUpdate();
                    }
                }
            }
           // Reached whether or not validation passed; with a validation error info stays empty
           // and only the error is passed back.
           this.GoBack(info, validationResult);
        }

        private void btnCancel_Click(object sender, System.EventArgs e)
        {
            this.GoBack();
        }

        #region "Database Handling"

        /// <summary>
        /// Sets the queryString value(s) to the mForum & mForum* private variables, stores
        /// forum data to the form. If something is wrong informs with error message (for example
        /// non existent forum), or simply hides whole form.
        /// </summary>
        /// <param name="queryString">value of the request.queryString("forumId") or request.queryString("forumCodeName")</param>
        private void SetFormValues(string queryString)
        {
            // SetFormValues is only called from Page_Load when the request is not a postback, so
            // this test only guards against other callers.
            if (!this.Page.IsPostBack)
            {   switch (this.mSelectionType)
                {
                    // No valid forum or group selector was found in the query, so the form is
                    // hidden and no record is loaded.
                    case Forums.ForumFunctions.SelectionTypeEnum.NotSpecified:
                        this.lblError.Text = ResMan.GetString("ForumEdit.ForumGroupNotSelected");
                        this.mShowForm = false;
                        // Return skips the load-to-form step at the end of the method, so the
                        // group ID label keeps the raw query value that the insert later parses.
                        return;
                    case Forums.ForumFunctions.SelectionTypeEnum.InsertNewByForumGroupID:
                        // int.Parse throws on a value that is not a whole number; GroupId is
                        // assumed to be set only for numeric query values.
                        if (ForumWebFunctions.ForumGroupExists(int.Parse(queryString)))
                        {
                            lblForumIDValue.Text = ResMan.GetString("ForumEdit.NoForumIDValue");
                            lblForumGroupIDValue.Text = queryString;
                        }
                        else
                        {
                            // The group-edit resource is used for the not-found message; the value
                            // is HTML encoded before being put into the label.
                            this.lblError.Text = ResMan.GetString("ForumGroupEdit.NotFoundByID").Replace("##ForumGroupID##", this.Server.HtmlEncode(queryString));
                            this.mShowForm = false;
                        }
                        return;
                    case Forums.ForumFunctions.SelectionTypeEnum.InsertNewByForumGroupCodeName:
                        // The group is selected by code name; the label takes its ID, which
                        // LoadFormToObject parses on save.
                        if (ForumWebFunctions.ForumGroupExists(queryString))
                        {
                            lblForumIDValue.Text = ResMan.GetString("ForumEdit.NoForumIDValue");
                            lblForumGroupIDValue.Text = ForumFunctions.GetIDByCodeName("CMSForums.ForumGroup", queryString, new GeneralConnection()).ToString();
                        }
                        else
                        {
                            this.lblError.Text = ResMan.GetString("ForumGroupEdit.NotFoundByID").Replace("##ForumGroupID##", this.Server.HtmlEncode(queryString));
                            this.mShowForm = false;
                        }
                        return;
                    case Forums.ForumFunctions.SelectionTypeEnum.ByID:
                        // If queryString is number then take the respective data (if exists) from the database 
                        if (Microsoft.VisualBasic.Information.IsNumeric(queryString))
                        {
                            this.CurrentForum.SelectData(int.Parse(queryString));
                        }

                        // If there is non existent query data, it raises error message 
                        // and hides the form (according to the showForm variable)
                        if (this.mForum == null || this.mForum.IsEmpty() || this.mForum.ForumID == 0)
                        {
                            this.lblError.Text = ResMan.GetString("ForumEdit.NotFoundByID").Replace("##ForumID##", this.Server.HtmlEncode(queryString));
                            this.mForum = null;
                        }
                        break;
                    case Forums.ForumFunctions.SelectionTypeEnum.ByCodeName:
                        // CurrentForum always returns an object, so no null test is needed before
                        // IsEmpty here.
                        this.CurrentForum.SelectData(queryString);

                        // If there is non existent query data, it raises error message 
                        // and hides the form (according to the showForm variable)
                        if (this.mForum.IsEmpty() || this.mForum.ForumID == 0)
                        {
                            this.lblError.Text = ResMan.GetString("ForumEdit.NotFoundByCodeName").Replace("##ForumCodeName##", this.Server.HtmlEncode(queryString));
                            this.mForum = null;
                        }
                        break;
                    case Forums.ForumFunctions.SelectionTypeEnum.ByIDPath:
                        TreeProvider tree = null;
                        TreeNode node = null;
                        tree = Functions.GetTreeProvider();
                        
                        // Check if there is a non empty record with the StateIDPath in the database
                        // Explicit path type
                        node = tree.SelectSingleNode(queryString, TreePathTypeEnum.Explicit, "CMSForums.Forum");

                        if (node != null)
                        {
                            // The path is kept only when a node was found, so the OK handler later
                            // reuses the same path.
                            this.StateIDPath = queryString;
                            // Existent data found, put it to the forum
                            this.mForum = new Forum(node.DataRow);
                            node = null;

                            // If there is non existent query data, it raises error message 
                            // and hides the form (according to the showForm variable)
                            if (this.mForum == null || this.mForum.IsEmpty() || this.mForum.ForumID == 0)
                            {
                                this.lblError.Text = ResMan.GetString("ForumEdit.NotFoundByIDPath").Replace("##ForumIDPath##", this.Server.HtmlEncode(queryString));
                                this.mForum = null;
                            }
                        }
                        else
                        {
                            // The forum doesn't exist, check if there is a correct path to the parent forum group
                            node = tree.SelectSingleNode(queryString, TreePathTypeEnum.Explicit, "CMSForums.ForumGroup");

                            if (node != null)
                            {
                                this.StateIDPath = queryString;
                                
                                // Prepare The empty form for insert
                                this.mForum = this.CurrentForum;
                                this.mForum.ForumGroupID = Convert.ToInt32(node.DataRow["GroupID"]);
                            }
                            else
                            {
                                this.lblError.Text = ResMan.GetString("ForumEdit.NotFoundParentIDPath").Replace("##ForumParentIDPath##", this.Server.HtmlEncode(queryString));
                                this.mForum = null;
                            }                        
                        }
                        tree = null;
                        break;
                }

                // If there is proper query data and SetFormValue don't require to hide the form, 
                // put the everything from the db to the form
                 if (this.mForum != null)
                {
                    // StateID takes the loaded ID, or 0 for a new forum in the tree case, and
                    // decides insert or update on postback.
                    this.StateID = this.mForum.ForumID;
                    this.LoadObjectToForm();
                }
                else
                {
                    // Hide the form when the form shouldn't be shown
                    this.mShowForm = false;
                }
            }
        }

        /// <summary>
        /// Validates and normalizes the form values (strip html, if html not allowed).
        /// </summary>
        private string ValidateAndNormalizeFormValues()
        {
            string result = "";

            string displayName = this.txtForumDisplayName.Text;
            string codeName = this.txtForumCodeName.Text;

            // Validate DisplayName & CodeName of the Forum
            result = ForumWebFunctions.ValidateNewNames("Forum", ref displayName, ref codeName);
            this.txtForumDisplayName.Text = displayName;
            this.txtForumCodeName.Text = codeName;

            return result;
        }

        /// <summary>
        /// Clears all form values (not forum ID values though, it's needed also after inserting,
        /// modification and when forum with non-existent ID is being edited).
        /// </summary>
        private void ClearFormValues()
        {              
            // The ID labels are left unchanged, because after an insert the group ID is still
            // needed for the next record.
            txtForumDisplayName.Text = "";
            txtForumCodeName.Text = "";
            txtForumDescription.Text = "";
            cbForumOpen.Checked = false;
            cbForumModerated.Checked = false;
            this.txtForumSendEmailsTo.Text = "";
            this.cbForumDisplayEmails.Checked = false;
            this.cbForumRequireEmail.Checked = false;

        }

        /// <summary>
        /// Loads all forum values into the form.
        /// </summary>
        private void LoadObjectToForm()
        {
            // Fill the all form fields, as Editing data
            this.lblForumIDValue.Text = this.mForum.ForumID.ToString();
            this.txtForumDisplayName.Text = this.mForum.ForumDisplayName;
            this.txtForumCodeName.Text = this.mForum.ForumCodeName;
            this.txtForumDescription.Text = this.Server.HtmlDecode(this.mForum.ForumDescription);
            this.lblForumGroupIDValue.Text = this.mForum.ForumGroupID.ToString();
            this.cbForumOpen.Checked = this.mForum.ForumOpen;
            this.cbForumModerated.Checked = this.mForum.ForumModerated;
            this.txtForumSendEmailsTo.Text = this.Server.HtmlDecode(this.mForum.ForumSendEmailsTo);
            this.cbForumDisplayEmails.Checked = this.mForum.ForumDisplayEmails;
            this.cbForumRequireEmail.Checked = this.mForum.ForumRequireEmail;
        }

        /// <summary>
        /// Loads all form values into the foroum (class data object).
        /// </summary>
        private void LoadFormToObject()
        {
            // ForumID comes from view state and not from the page, so a posted form cannot change
            // which record is written.
            this.mForum.ForumID = this.StateID;
            this.mForum.ForumDisplayName = this.txtForumDisplayName.Text;
            this.mForum.ForumCodeName = this.txtForumCodeName.Text;
            // The description and e-mail list are stored HTML encoded; LoadObjectToForm decodes
            // them for editing.
            this.mForum.ForumDescription = this.Server.HtmlEncode(this.txtForumDescription.Text);
            // Throws FormatException when the label does not hold an integer, such as the "no ID"
            // resource text or a group code name.
            this.mForum.ForumGroupID = int.Parse(this.lblForumGroupIDValue.Text);
            this.mForum.ForumOpen = cbForumOpen.Checked;
            this.mForum.ForumModerated = cbForumModerated.Checked;
            this.mForum.ForumSendEmailsTo = this.Server.HtmlEncode(this.txtForumSendEmailsTo.Text);
            this.mForum.ForumDisplayEmails = cbForumDisplayEmails.Checked;
            this.mForum.ForumRequireEmail = this.cbForumRequireEmail.Checked;
        }

        /// <summary>
        /// Loads data from forum object to the tree node.
        /// </summary>
        /// <param name="node">Node to load to</param>
        private void LoadObjectToNode(ref TreeNode node)
        {
            // Validate data
            mForum.Validate();
            
            string colName = null;
            // Load All (stored) data and set the values to the node
            for (int columnIdx = 0; columnIdx <= this.mForum.DataRow.Table.Columns.Count - 1; columnIdx++)
            {
                colName = this.mForum.DataRow.Table.Columns[columnIdx].ColumnName;
                node.SetValue(colName, this.mForum.GetValue(colName));
            }
            // Set NodeAlias and NodeName as well
            node.SetValue("NodeAlias", this.mForum.ForumCodeName);
            node.SetValue("NodeName", this.mForum.ForumDisplayName);
        }

        #endregion

        #region "Form & Resource management"

        /// <summary>
        /// Sets the initial form state (if the user is editing the form then it hides the form
        /// or perform some initial form loads,...).
        /// </summary>
        private void SetFormInitialState()
        {
            // Both labels become visible only when there is error text; the info label is never
            // shown on its own here.
            this.lblError.Visible = this.lblError.Text.Trim().Length > 0;
            this.lblInfo.Visible = this.lblError.Text.Trim().Length > 0;

            if (!this.Page.IsPostBack)
            {   if (mShowForm)
                {
                    this.lblForumID.Text = ResMan.GetString("ForumEdit.ForumID");
                    this.lblForumDisplayName.Text = ResMan.GetString("ForumEdit.ForumDisplayName");
                    this.lblForumCodeName.Text = ResMan.GetString("ForumEdit.ForumCodeName");
                    this.lblForumDescription.Text = ResMan.GetString("ForumEdit.ForumDescription");
                    this.lblForumGroupID.Text = ResMan.GetString("ForumEdit.ForumGroupID");
                    this.cbForumOpen.Text = ResMan.GetString("ForumEdit.ForumOpen");
                    this.cbForumModerated.Text = ResMan.GetString("ForumEdit.ForumModerated");
                    this.lblForumSendEmailsTo.Text = ResMan.GetString("ForumEdit.ForumSendEmailsTo");
                    this.cbForumDisplayEmails.Text = ResMan.GetString("ForumEdit.ForumDisplayEmails");
                    this.cbForumRequireEmail.Text = ResMan.GetString("ForumEdit.ForumRequireEmail");
                    this.btnOK.Text = ResMan.GetString("ForumEdit.OK");
                }
                else
                {
                    this.HideForm();
                }

                // Default (Initial) Form Values
                this.lblHeader.Text = ResMan.GetString("ForumEdit.Header");
                this.btnCancel.Text = ResMan.GetString("ForumEdit.Cancel");
            }
        }

        /// <summary>
        /// Hides the whole form.
        /// </summary>
        private void HideForm()
        {
            this.lblForumID.Visible = false;
            this.lblForumIDValue.Visible = false;
            this.lblForumDisplayName.Visible = false;
            this.txtForumDisplayName.Visible = false;
            this.lblForumCodeName.Visible = false;
            this.txtForumCodeName.Visible = false;
            this.lblForumDescription.Visible = false;
            this.txtForumDescription.Visible = false;
            this.lblForumGroupID.Visible = false;
            this.lblForumGroupIDValue.Visible = false;
            this.cbForumOpen.Visible = false;
            this.cbForumModerated.Visible = false;
            this.lblForumSendEmailsTo.Visible = false;
            this.txtForumSendEmailsTo.Visible = false;
            this.cbForumDisplayEmails.Visible = false;
            this.cbForumRequireEmail.Visible = false;
            this.btnOK.Visible = false;
        }
        #endregion

        #region "Others"

        /// <summary>
        /// Things to do after record has been successfully inserted to db.
        /// </summary>
        private string DoAfterInsert()
        {
            // After an insert the fields are cleared so the form is ready for another new forum.
            string info = null;
            this.ClearFormValues();
            // Compose info label for "Changes saved."
            info = ResMan.GetString(mPageResourcesPrefix + "ChangesInserted");
            return info;
        }

        /// <summary>
        /// Things to do after record has been successfully updated.
        /// </summary>
        private string DoAfterUpdate()
        {
            string info = null;
            // After an update the form shows the saved object's values again.
            this.LoadObjectToForm();

            // Compose info label for "Changes saved."
            info = ResMan.GetString(mPageResourcesPrefix + "ChangesSaved");

            return info;
        }

        private void GoBack()
        {
            ltlScript.Text = ForumWebFunctions.GoBack();
        }

        private void GoBack(string info, string err)
        {
            // Empty messages are passed without a key; the keys use the forumgroups prefix, so the
            // listing reads forum and group messages from the same keys.
            if (info + "" != "")
            {
                info = "forumgroupsinfomsg=" + info;
            }
            if (err + "" != "")
            {
                err = "forumgroupserrormsg=" + err;
            }
            ltlScript.Text = ForumWebFunctions.GoBack(info, err);
        }

        /// <summary>
        /// Passes the selection type and selectors by reference to the shared reload helper.
        /// </summary>
        private void ReloadPage()
        {
            string idSelector = "forum";
            string codeNameSelector = this.mForum.ForumCodeName;

            ForumWebFunctions.ReloadPage(Context, ref mSelectionType, ref idSelector, ref codeNameSelector);
        }

        private string ProcessRequestQuery()
        {
            // Checks the query string, returns it and also sets the 'mSelectionType' variable
            return ForumWebFunctions.ProcessRequestQueryModify(Request, "forum", "forumgroup", ref this.mSelectionType);
        }

        #endregion        
    }
}
