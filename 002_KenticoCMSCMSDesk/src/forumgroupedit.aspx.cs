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
    /// Summary description for ForumGroupEdit.
    /// </summary>
    public class ForumGroupEdit : Page
    {
        #region "Constants"
        private readonly string mPageResourcesPrefix = "ForumGroupEdit.";
        #endregion

        #region "Variables"
        private ForumGroup mForumGroup = null;
        private bool mShowForm = true;
        private Kentico.CMS.Forums.ForumFunctions.SelectionTypeEnum mSelectionType; 
        #endregion

        #region "Controls"
        protected System.Web.UI.WebControls.Label lblHeader;
        protected System.Web.UI.WebControls.Label lblInfo;
        protected System.Web.UI.WebControls.Label lblError;
        protected System.Web.UI.WebControls.Label lblForumGroupID;
        protected System.Web.UI.WebControls.Label lblForumGroupIDValue;
        protected System.Web.UI.WebControls.Label lblForumGroupDisplayName;
        protected System.Web.UI.WebControls.TextBox txtForumGroupDisplayName;
        protected System.Web.UI.WebControls.Label lblForumGroupCodeName;
        protected System.Web.UI.WebControls.TextBox txtForumGroupCodeName;
        protected System.Web.UI.WebControls.Label lblForumGroupDescription;
        protected System.Web.UI.WebControls.TextBox txtForumGroupDescription;
        protected System.Web.UI.WebControls.Button btnOK;
        protected System.Web.UI.WebControls.Button btnCancel;
        protected System.Web.UI.WebControls.Literal ltlScript;
        #endregion

        #region "Properties"

        /// <summary>
        /// Lazily creates an empty group on first access, so mForumGroup is never null after this
        /// property has been read.
        /// </summary>
        protected ForumGroup CurrentForumGroup
        {
            get
            {
                if (mForumGroup == null)
                {
                    mForumGroup = new ForumGroup(new Kentico.CMS.DataEngine.GeneralConnection(Functions.GetConnectionString()));
                }
                return (mForumGroup);
            }
        }


        /// <summary>
        /// ID of the group being edited, kept in view state across the postback; 0 means insert.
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
        /// Explicit tree path of the group node, or of the parent node when inserting.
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

        private void Page_Load(object sender, System.EventArgs e)
        {
            if (!this.IsPostBack)
            {
                this.SetFormValues(this.ProcessRequestQuery());
                this.SetFormInitialState();
                ViewState["SelectionType"] = this.mSelectionType;
            }
            else if (ViewState["SelectionType"] != null)
            {
                this.mSelectionType = (Kentico.CMS.Forums.ForumFunctions.SelectionTypeEnum)ViewState["SelectionType"];
            }
        }

        /// <summary>
        /// Unlike the forum page, values are copied to the object before the branch, so GroupID
        /// equals StateID in both the tree and database paths.
        /// </summary>
        private void btnOK_Click(object sender, System.EventArgs e)
        {
            string validationResult = "";
            string info = "";

            // Validation of input data
            validationResult = this.ValidateAndNormalizeFormValues();

            if (validationResult + "" == "")
            {
                // Save changes;
                this.mForumGroup = this.CurrentForumGroup;
                // Sets GroupID from StateID, which is the value that the checks below use to
                // choose insert or update.
                this.LoadFormToObject();

                // Decide inserting new node (new page) to the tree, or inserting into the db
                // or updating the whole node, or updating the db only
                if (this.mSelectionType == Kentico.CMS.Forums.ForumFunctions.SelectionTypeEnum.ByIDPath)
                {
                    TreeProvider newTree = null;
                    TreeNode newNode = null;
                    newTree = Functions.GetTreeProvider();

                    if (mForumGroup.GroupID == 0)
                    {
                        // Insert a new category to the tree
                        newNode = new TreeNode("CMSForums.ForumGroup", newTree);
                        this.LoadObjectToNode(ref newNode);
                        newNode.Insert(this.StateIDPath, TreePathTypeEnum.Explicit);
                        newNode.Update();
                        info = this.DoAfterInsert();
                    }
                    else
                    {
                        // Update the whole node in the tree
                        newNode = newTree.SelectSingleNode(this.StateIDPath, TreePathTypeEnum.Explicit, "CMSForums.ForumGroup");
                        this.LoadObjectToNode(ref newNode);
                        newNode.Update();
                        info = this.DoAfterUpdate();
                    }
                }
                else
                {
                    // The database update writes the form values over a fresh object without
                    // loading the record first, so columns the form does not show go with whatever
                    // the empty object holds.
                    if (mForumGroup.GroupID == 0)
                    {
                        // Insert new data to the db
                        this.mForumGroup.Insert();
                        info = this.DoAfterInsert();
                    }
                    else
                    {
                        // Update data in the db
                        this.mForumGroup.Update();
                        info = this.DoAfterUpdate();
                    }
                }
            }
            this.GoBack(info, validationResult);
        }

        private void btnCancel_Click(object sender, System.EventArgs e)
        {
            this.GoBack();
        }

        #region "Database Handling"

        /// <summary>
        /// Sets the queryString value(s) to the mForumGroup & mForumGroup* private variables, stores
        /// forum data to the form. If something is wrong informs with error message (for example
        /// non existent forum group), or simply hides whole form .
        /// </summary>
        /// <param name="queryString">value of the request query string selecting the forum group</param>
        private void SetFormValues(string queryString)
        {
            if (!this.Page.IsPostBack)
            {
                switch (this.mSelectionType)
                {
                    // Without a selector the form stays open for a new group; unlike the forum
                    // page, nothing is hidden.
                    case Forums.ForumFunctions.SelectionTypeEnum.NotSpecified:
                        this.lblForumGroupIDValue.Text = ResMan.GetString("ForumGroupEdit.NoGroupIDValue");
                        // Return skips the load-to-form step, so StateID stays 0 and the save
                        // inserts.
                        return;
                    case Forums.ForumFunctions.SelectionTypeEnum.ByID:
                        // If queryString is number then take the respective data (if exists) from the database 
                        if (Microsoft.VisualBasic.Information.IsNumeric(queryString))
                        {
                            this.CurrentForumGroup.SelectData(int.Parse(queryString));
                        }

                        // If there is non existent query data, it raises error message 
                        // and hides the form (according to the showForm variable)
                        if (this.mForumGroup == null || this.mForumGroup.IsEmpty() || this.mForumGroup.GroupID == 0)
                        {
                            this.lblError.Text = ResMan.GetString("ForumGroupEdit.NotFoundByID").Replace("##ForumGroupID##", this.Server.HtmlEncode(queryString));
                            this.mForumGroup = null;
                        }
                        break;
                    case Forums.ForumFunctions.SelectionTypeEnum.ByCodeName:
                        // CurrentForumGroup always returns an object, so IsEmpty is safe to call.
                        this.CurrentForumGroup.SelectData(queryString);
                        // If there is non existent query data, it raises error message 
                        // and hides the form (according to the showForm variable)
                        if (this.mForumGroup.IsEmpty() || this.mForumGroup.GroupID == 0)
                        {
                            this.lblError.Text = ResMan.GetString("ForumGroupEdit.NotFoundByCodeName").Replace("##ForumGroupCodeName##", this.Server.HtmlEncode(queryString));
                            this.mForumGroup = null;
                        }
                        break;
                    case Forums.ForumFunctions.SelectionTypeEnum.ByIDPath:
                        TreeProvider tree = null;
                        TreeNode node = null;
                        tree = Functions.GetTreeProvider();

                        // Check if there is a non empty record with the StateIDPath in the database
                        // Explicit path type
                        node = tree.SelectSingleNode(queryString, TreePathTypeEnum.Explicit, "CMSForums.ForumGroup");
                        if (node != null)
                        {
                            this.StateIDPath = queryString;
                            // Existent data found, put it to the forum group
                            this.mForumGroup = new ForumGroup(node.DataRow);
                            node = null;

                            // If there is non existent query data, it raises error message 
                            // and hides the form (according to the showForm variable)
                            if (this.mForumGroup == null || this.mForumGroup.IsEmpty() || this.mForumGroup.GroupID == 0)
                            {
                                this.lblError.Text = ResMan.GetString("ForumGroupEdit.NotFoundByIDPath").Replace("##ForumGroupIDPath##", this.Server.HtmlEncode(queryString));
                                this.mForumGroup = null;
                            }
                        }
                        else
                        {
                            // The forum group doesn't exist, check if there is a correct path to the parent node
                            node = tree.SelectSingleNode(queryString, TreePathTypeEnum.Explicit);
                            if (node != null)
                            {
                                this.StateIDPath = queryString;
                                // Prepare The empty form for insert
                                this.mForumGroup = this.CurrentForumGroup;
                            }
                            else
                            {
                                this.lblError.Text = ResMan.GetString("ForumGroupEdit.NotFoundParentIDPath").Replace("##ForumGroupParentIDPath##", this.Server.HtmlEncode(queryString));
                                this.mForumGroup = null;
                            }
                        }
                        tree = null;
                        break;
                }
                // If there is proper data and SetFormValue don't require to hide the form, 
                // put the everything from the db to the form
                if (this.mForumGroup != null)
                {
                    // 0 for a new group, which makes the postback insert.
                    this.StateID = this.mForumGroup.GroupID;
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

            string displayName = this.txtForumGroupDisplayName.Text;
            string codeName = this.txtForumGroupCodeName.Text;

            // Validate DisplayName & CodeName of forum group
            result = ForumWebFunctions.ValidateNewNames("ForumGroup", ref displayName, ref codeName);
            this.txtForumGroupDisplayName.Text = displayName;
            this.txtForumGroupCodeName.Text = codeName;
            return result;
        }

        /// <summary>
        /// Clears all form values (not forum group ID values though, it's needed also after inserting,
        /// modification and when forum group with non-existent ID is being edited).
        /// </summary>
        private void ClearFormValues()
        {
            // The ID label keeps its value; only the editable fields are reset.
            this.txtForumGroupDisplayName.Text = "";
            this.txtForumGroupCodeName.Text = "";
            this.txtForumGroupDescription.Text = "";
        }

        /// <summary>
        /// Loads forum group values into the form.
        /// </summary>
        private void LoadObjectToForm()
        {
            // Fill the all form fields, as Editing data
            this.lblForumGroupIDValue.Text = this.mForumGroup.GroupID.ToString();
            this.txtForumGroupDisplayName.Text = this.mForumGroup.GroupDisplayName;
            this.txtForumGroupCodeName.Text = this.mForumGroup.GroupCodeName;
            this.txtForumGroupDescription.Text = this.mForumGroup.GroupDescription;
        }

        /// <summary>
        /// Loads all forum group values into the forum group object.
        /// </summary>
        private void LoadFormToObject()
        {
            // The ID comes from view state, so it cannot be changed from the posted form.
            this.mForumGroup.GroupID = this.StateID;
            this.mForumGroup.GroupDisplayName = this.txtForumGroupDisplayName.Text;
            this.mForumGroup.GroupCodeName = this.txtForumGroupCodeName.Text;
            this.mForumGroup.GroupDescription = this.txtForumGroupDescription.Text;
        }

        /// <summary>
        /// Loads data from forum group object to the tree node.
        /// </summary>
        /// <param name="node">Node to load to</param>
        private void LoadObjectToNode(ref TreeNode node)
        {
            // Validate data
            mForumGroup.Validate();
            
            string colName = null;
            // Load All (stored) data and set the values to the node
            for (int columnIdx = 0; columnIdx <= this.mForumGroup.DataRow.Table.Columns.Count - 1; columnIdx++)
            {
                colName = this.mForumGroup.DataRow.Table.Columns[columnIdx].ColumnName;
                node.SetValue(colName, this.mForumGroup.GetValue(colName));
            }
            // Set NodeAlias and NodeName as well
            node.SetValue("NodeAlias", this.mForumGroup.GroupCodeName);
            node.SetValue("NodeName", this.mForumGroup.GroupDisplayName);
        }

        #endregion

        #region "Form & Resource management"

        /// <summary>
        /// Sets the initial form state (if the user is editing the form then it hides the form
        /// or perform some initial form loads,...).
        /// </summary>
        private void SetFormInitialState()
        {
            // The info label is shown only when there is error text, matching the error label.
            this.lblError.Visible = this.lblError.Text.Trim().Length > 0;
            this.lblInfo.Visible = this.lblError.Text.Trim().Length > 0;
            if (!this.Page.IsPostBack)
            {
                if (mShowForm)
                {
                    this.lblForumGroupID.Text = ResMan.GetString("ForumGroupEdit.GroupID");
                    this.lblForumGroupDisplayName.Text = ResMan.GetString("ForumGroupEdit.GroupDisplayName");
                    this.lblForumGroupCodeName.Text = ResMan.GetString("ForumGroupEdit.GroupCodeName");
                    this.lblForumGroupDescription.Text = ResMan.GetString("ForumGroupEdit.GroupDescription");
                    this.btnOK.Text = ResMan.GetString("ForumGroupEdit.OK");
                }
                else
                {
                    this.HideForm();
                }

                // Default (Initial) Form Values
                this.lblHeader.Text = ResMan.GetString("ForumGroupEdit.Header");
                this.btnCancel.Text = ResMan.GetString("ForumGroupEdit.Cancel");
            }
        }

        /// <summary>
        /// Hides the whole form.
        /// </summary>
        private void HideForm()
        {
            this.lblForumGroupID.Visible = false;
            this.lblForumGroupIDValue.Visible = false;
            this.lblForumGroupDisplayName.Visible = false;
            this.txtForumGroupDisplayName.Visible = false;
            this.lblForumGroupCodeName.Visible = false;
            this.txtForumGroupCodeName.Visible = false;
            this.lblForumGroupDescription.Visible = false;
            this.txtForumGroupDescription.Visible = false;
            this.btnOK.Visible = false;
        }
        #endregion

        #region "Others"

        /// <summary>
        /// Things to do after record has been successfully inserted to db.
        /// </summary>
        private string DoAfterInsert()
        {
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
            this.LoadObjectToForm();

            // Compose info label for "Changes saved."
            info = ResMan.GetString(mPageResourcesPrefix + "ChangesSaved");

            return info;
        }

        private void GoBack()
        {
            this.ltlScript.Text = ForumWebFunctions.GoBack();
        }

        private void GoBack(string info, string err)
        {
            // Empty messages are sent without a key to the listing's return helper.
            if (info + "" != "")
            {
                info = "forumgroupsinfomsg=" + info;
            }
            if (err + "" != "")
            {
                err = "forumgroupserrormsg=" + err;
            }
            this.ltlScript.Text = ForumWebFunctions.GoBack(info, err);
        }

        private void ReloadPage()
        {
            string idSelector = "forumgroup";
            string codeNameSelector = this.mForumGroup.GroupCodeName;

            ForumWebFunctions.ReloadPage(Context, ref mSelectionType, ref idSelector, ref codeNameSelector);
        }

        private string ProcessRequestQuery()
        {
            // Checks the query string, returns it and also sets the 'mSelectionType' variable
            return ForumWebFunctions.ProcessRequestQueryModify(Request, "forumgroup", ref mSelectionType);
        }

        #endregion
    }
}
