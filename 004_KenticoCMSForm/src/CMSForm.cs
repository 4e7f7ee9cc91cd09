/*
 * Builds an insert or edit form for one document in the content tree and writes the submitted
 * values back to the database. CreateChildControls calls LoadForm, which picks the node to work
 * on, loads and extends an XML form definition, adds status labels and versioning or workflow
 * links, and hosts a BasicForm whose events are routed back to this control. When BasicForm raises
 * its own OnAfterSave, SaveDataToDB reloads the node, copies the form row onto it, inserts or
 * updates it (through the version manager when the class is versioned), then clears and rebuilds
 * the child controls. SelectPath, SelectPathType, FormMode and FormName persist in ViewState
 * across postbacks, while idpath, the versioning cache and StopProcessing last for one request
 * only. A handler of any raised event can set StopProcessing to cut the current load or save
 * short, and the flag is then passed on to BasicForm.
 */
using System;
using System.Data;
using System.Configuration;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Xml;
using System.ComponentModel;
using Microsoft.VisualBasic;

using Kentico.CMS.MetadataEngine;
using Kentico.CMS.TreeEngine;
using Kentico.CMS.DataEngine;
using Kentico.CMS.WorkflowEngine;

using TreeNode = Kentico.CMS.TreeEngine.TreeNode;

namespace Kentico.CMS.Form
{	
	/// <summary>
	/// Implements INamingContainer, so the IDs given to child controls (mainErrorLabel,
	/// mainInfoLabel and the rest) are unique under this control and FindControl can locate them in
	/// SaveDataToDB and InvokeOnValidationFailedEvent.
	/// </summary>
	[ToolboxData("<{0}:CMSForm runat=server></{0}:CMSForm>")]
	public class CMSForm : System.Web.UI.WebControls.WebControl, INamingContainer
	{
		/// <summary>
		/// Three-state cache filled by UseVersioning: -1 means not looked up yet, 1 means the class
		/// is versioned, 0 means it is not. It is an ordinary field rather than ViewState, so every
		/// request looks up the class row again the first time it is needed.
		/// </summary>
		protected int pUseVersioning = -1;
		#region "Events"
		
		/// <summary>
		/// This delegate declares all the methods that will be called when the OnBeforeDataLoad event is fired. (Declares the signature)
		/// </summary>
		public delegate void OnBeforeDataLoadEventHandler();
		/// <summary>
		/// This event is fired just before data is loaded into edit form.
		/// </summary>
        public event OnBeforeDataLoadEventHandler OnBeforeDataLoad;        
		
		/// <summary>
		/// This delegate declares all the methods that will be called when the OnAfterDataLoad event is fired. (Declares the signature)
		/// </summary>
		public delegate void OnAfterDataLoadEventHandler();
		/// <summary>
		/// This event is fired just after data is loaded into edit form.
		/// </summary>
        public event OnAfterDataLoadEventHandler OnAfterDataLoad; 
		
		/// <summary>
		/// This delegate declares all the methods that will be called when the OnBeforeValidate event is fired. (Declares the signature)
		/// </summary>
		public delegate void OnBeforeValidateEventHandler();
		/// <summary>
		/// This event is fired just before form validation.
		/// </summary>
        public event OnBeforeValidateEventHandler OnBeforeValidate;
		
		/// <summary>
		/// This delegate declares all the methods that will be called when the OnAfterValidate event is fired. (Declares the signature)
		/// </summary>
		public delegate void OnAfterValidateEventHandler();
		/// <summary>
		/// This event is fired just after form validation.
		/// </summary>
        public event OnAfterValidateEventHandler OnAfterValidate;  
		
		/// <summary>
		/// This delegate declares all the methods that will be called when the OnBeforeSave event is fired. (Declares the signature)
		/// </summary>
		public delegate void OnBeforeSaveEventHandler();
		/// <summary>
		/// This event is fired just before save to database.
		/// </summary>
        public event OnBeforeSaveEventHandler OnBeforeSave;		 
		
		/// <summary>
		/// This delegate declares all the methods that will be called when the OnAfterSave event is fired. (Declares the signature)
		/// </summary>
		public delegate void OnAfterSaveEventHandler();
		/// <summary>
		/// This event is fired just after save to database.
		/// </summary>
        public event OnAfterSaveEventHandler OnAfterSave;
		
		/// <summary>
		/// This delegate declares all the methods that will be called when the OnSaveFailed event is fired. (Declares the signature)
		/// </summary>
		public delegate void OnSaveFailedEventHandler();
		/// <summary>
		/// This event is fired when save to database fails.
		/// </summary>
        public event OnSaveFailedEventHandler OnSaveFailed; 		
	   
		/// <summary>
		/// This delegate declares all the methods that will be called when the OnValidationFailed event is fired. (Declares the signature)
		/// </summary>
		public delegate void OnValidationFailedEventHandler();
		/// <summary>
		/// This event is fired when validation fails.
		/// </summary>
        public event OnValidationFailedEventHandler OnValidationFailed;
		
		/// <summary>
		/// This delegate declares all the methods that will be called when the OnCheckPermissions event is fired. (Declares the signature)
		/// </summary>
		public delegate void OnCheckPermissionsEventHandler();
		/// <summary>
		/// This event is fired when permissions should be checked.
		/// </summary>
        public event OnCheckPermissionsEventHandler OnCheckPermissions;	
		
		#endregion
		
		#region "Properties"

        /// <summary>
        /// Indicates if button for closing the window should be displayed.
        /// </summary>
        [Description("Indicates if button for closing the window should be displayed."), Browsable(true), DefaultValue(false)]
        public bool DisplayCloseWindowButton
        {
            // The first read stores false in ViewState, so later reads return the stored value.
            // LoadForm passes this value to BasicForm.
            get
            {
                if (ViewState["DisplayCloseWindowButton"] == null)
                {
                    ViewState["DisplayCloseWindowButton"] = false;
                }
                return Convert.ToBoolean(ViewState["DisplayCloseWindowButton"]);
            }
            set
            {
                ViewState["DisplayCloseWindowButton"] = value;
            }
        }

        /// <summary>
        /// Optional IDPath of the document that should be used as a template with default values.
        /// </summary>
        [Category("Behavior"), Description("Optional IDPath of the document that should be used as a template with default values."), DefaultValue("")]
        public string DefaultValuesIdPath
        {
            // An empty value means new documents start with blank fields. Otherwise LoadForm in
            // insert mode copies field values from the document at this explicit path, and
            // SaveDataToDB uses the same document again when it copies a file for a multilingual
            // site.
            get
            {
                if (ViewState["DefaultValuesIdPath"] == null)
                {
                    ViewState["DefaultValuesIdPath"] = "";
                }
                return Convert.ToString(ViewState["DefaultValuesIdPath"]);
            }
            set
            {
                ViewState["DefaultValuesIdPath"] = value;
            }
        }

		/// <summary>
		/// Indicates if versioning and workflow information should be displayed.
		/// </summary>
		[Category("Behavior"), Description("Indicates if versioning and workflow information should be displayed."), DefaultValue(true)]
		public bool DisplayVersioningInfo
		{
            // Defaults to true on first read. It only matters in update mode for a versioned
            // class, where it controls whether the versioning and workflow block is created at
            // all.
            get
            {
                if (ViewState["DisplayVersioningInfo"] == null)
                {
                    ViewState["DisplayVersioningInfo"] = true;
                }
                return Convert.ToBoolean(ViewState["DisplayVersioningInfo"]);
            }
            set
            {
                ViewState["DisplayVersioningInfo"] = value;
            }
		}

        /// <summary>
        /// Virtual path to the WYSIWYG editor support folder.
        /// </summary>
        [Category("Behavior"), Description("Virtual path to the WYSIWYG editor support folder.")]
        public string FreeTextBoxSupportFolder
        {
            get
            {
                // Returns an empty string when nothing has been set. The value is passed through
                // to BasicForm unchanged.
                return Convert.ToString(ViewState["FreeTextBoxSupportFolder"]) + "";
            }
            set
            {
                ViewState["FreeTextBoxSupportFolder"] = value;
            }
        }

        /// <summary>
        /// Stops form loading and further processing.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool StopProcessing
        {
            // Kept in a plain field, so it is false again at the start of every request. Handlers
            // set it while an event is being raised, and after each raise the code checks it and,
            // when it is set, also stops BasicForm.
            get
            {
                return mStopProcessing;
            }
            set
            {
                mStopProcessing = value;
            }
        }

        /// <summary>
        /// Gets and sets basic form object
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public BasicForm BasicForm
        {
            get
            {
                // Replaced by a new instance every time LoadForm runs, including the rebuild that
                // follows a successful save.
                return mBasicForm;
            }
            set
            {
                mBasicForm = value;
            }
        }

        /// <summary>
        /// Path of node to be edited.
        /// </summary>
        [Category("Data"), Description("Path of node to be edited.")]
        public string SelectPath
        {
            get
            {
                // In update mode this is the path of the node being edited. In insert mode it is
                // the path of the parent, which Insert receives. After a successful insert it is
                // changed to the new node's IDPath.
                return Convert.ToString(ViewState["SelectPath"]);
            }
            set
            {
                ViewState["SelectPath"] = value;
            }
        }

        /// <summary>
        /// Form name in form application.class.form
        /// </summary>
        [Category("Data"), Description("Form name in form application.class.form.")]
        public string FormName
        {
            get
            {
                // Expected in the form application.class.form. For example, "cms.article.default"
                // gives the class name "cms.article" in GetClassName and the config file
                // <CMSMetadataFolder>/cms/article/forms/default.config in LoadForm. When it is
                // empty, LoadForm or GetClassName fills it in as "<class name>.default".
                return Convert.ToString(ViewState["FormName"]);
            }
            set
            {
                ViewState["FormName"] = value;
            }
        }

        /// <summary>
        /// Node path type
        /// </summary>
        [Category("Data"), Description("Node path type.")]
        public TreePathTypeEnum SelectPathType
        {
            get
            {
                // Unboxes the stored value directly with no default, so this property must be
                // assigned before the form loads.
                return (TreePathTypeEnum)ViewState["SelectPathType"];
            }
            set
            {
                ViewState["SelectPathType"] = value;
            }
        }

        /// <summary>
        /// Treeprovider instance used for communication with DB
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public TreeProvider TreeProvider
        {
            get
            {
                // Created lazily once per control instance. When the session has CMSUserID, its
                // UserID is set from it, and LoadForm later compares that UserID with
                // CheckedOutByUserID to decide who may edit.
                if (mTreeProvider == null)
                {
                    mTreeProvider = new TreeProvider();
                    if (Context.Session["CMSUserID"] != null)
                    {
                        mTreeProvider.UserID = Convert.ToInt32(Context.Session["CMSUserID"]);
                    }
                }
                return mTreeProvider;
            }
            set
            {
                mTreeProvider = value;
            }
        }

        /// <summary>
        /// Form mode - insert or update
        /// </summary>
        [Category("Behavior"), Description("Form mode - insert or update.")]
        public FormModeEnum FormMode
        {
            get
            {
                // Like SelectPathType, this has no default and must be set before the form loads.
                // SaveDataToDB switches it from Insert to Update after a successful insert.
                return (FormModeEnum)ViewState["FormMode"];
            }
            set
            {
                ViewState["FormMode"] = value;
            }
        }

		#endregion

		#region "Variables"
        /// <summary>
        /// The form created and wired in LoadForm. SaveDataToDB reads the submitted values from its
        /// DataRow.
        /// </summary>
        protected BasicForm mBasicForm;
        protected TreeProvider mTreeProvider;
        protected bool mStopProcessing;
        /// <summary>
        /// Set from the edited node in update mode and used to build the lock.aspx and publish.aspx
        /// links. It stays empty in insert mode until LoadForm runs again after the insert.
        /// </summary>
        protected string idpath = "";
		#endregion
		
		#region "Constructor"
	    public CMSForm()
		{
            // Processing is enabled by default. Event handlers may turn it off later in the same
            // request.
            mStopProcessing = false;
		}
		#endregion
		
		#region "Control methods"

		#region "Control construction"
		/// <summary>
		/// Creates control hierarchy
		/// </summary>
		protected override void CreateChildControls() 
		{
            // Also called directly by SaveDataToDB after it clears Controls, so the whole child
            // tree is rebuilt for the saved state.
            LoadForm();
		}

        /// <summary>
        /// On pre render
        /// </summary>
        protected override void OnPreRender(EventArgs e)
        {
           
        }



		/// <summary>
		/// Choose right form depending on form mode, loads form configuration, initialize and add BasicForm to controls collection
		/// </summary>
		private void LoadForm()
		{
			// All labels and links are created on every call, but the versioning and workflow ones
			// are only added to Controls in update mode with versioning. Text or visibility set on
			// them in other modes never reaches the page.
			System.Web.UI.WebControls.Label mainErrorLabel = new System.Web.UI.WebControls.Label();
			System.Web.UI.WebControls.Label mainInfoLabel = new System.Web.UI.WebControls.Label();
			System.Web.UI.WebControls.Label mainVersioningInfoLabel = new System.Web.UI.WebControls.Label();
			System.Web.UI.LiteralControl separator = new LiteralControl("<br/>");
			System.Web.UI.WebControls.LinkButton mainVersioningSaveLink = new System.Web.UI.WebControls.LinkButton();
			System.Web.UI.WebControls.Label mainWorkflowInfoLabel = new System.Web.UI.WebControls.Label();
			System.Web.UI.WebControls.LinkButton mainWorkflowSaveLink = new System.Web.UI.WebControls.LinkButton();


            // Treenode instance
			TreeNode ParentNode = null;
			
			FormInfo fi = null;
			// Receives the form definition from a .config file and is then changed in memory
			// before it is handed to BasicForm as a string.
			XmlDocument formXmlData = new XmlDocument();
            // Both managers share this control's TreeProvider, so they act for the same user ID.
            VersionManager verManager = new VersionManager(this.TreeProvider);
		    WorkflowManager workflowManager = new WorkflowManager(this.TreeProvider);

			// Zero means no user has the document checked out. The edit-permission decision below
			// depends on this.
			int CheckedOutByUserID = 0;
			
			DataClass workflowStepInfo = null;
			
			TreeNode dataNode = null;
			
			// Stays 0 in insert mode, which skips the workflow-step lookup because the document
			// does not exist yet.
			int NodeID = 0;

            // Raise the OnBeforeDataLoad event if it's registered
            if (OnBeforeDataLoad != null)
            {
                // Handlers run before any node is selected, so they can change properties such as
                // SelectPath or FormMode, or set StopProcessing.
                OnBeforeDataLoad();
            }
            // Stops the processing if it is desired by the event handler
            if (StopProcessing)
            {
                // BasicForm here is still the instance from an earlier load, if there was one,
                // because a new one has not been created yet.
                if (BasicForm != null)
                {
                    BasicForm.StopProcessing = true;
                }
                return;
            }

            // arrange data
            if (FormMode == FormModeEnum.Insert)
            {
                // Insert with no template: a blank node of the form's class supplies the empty
                // data row.
                if (DefaultValuesIdPath + "" == "")
                {

                    ParentNode = new TreeNode(GetClassName(), this.TreeProvider);
                }
                else
                {
                    ParentNode = new TreeNode(GetClassName(), this.TreeProvider);
                    // The template document is looked up by explicit path. Its values are copied
                    // into each column of the new node's row except the identity, tree-position,
                    // checkout, workflow and ACL columns listed next.
                    TreeNode defaultValuesNode = this.TreeProvider.SelectSingleNode(DefaultValuesIdPath, TreePathTypeEnum.Explicit);
                    DataColumn column = null;
                    string excludedColumns = ";nodeid;idpath;aliaspath;namepath;nodealias;parentnodeid;nodelevel;foreignkeyvalue;checkedoutbyuserid;checkedoutwhen;checkedoutversionhistoryid;publishedversionhistoryid;workflowstepid;aclid;urlpath;";
                    foreach (DataColumn column_loopVariable in ParentNode.DataRow.Table.Columns)
                    {
                        column = column_loopVariable;
                        // InStr returns 0 when the text is not found. Wrapping the lower-cased
                        // column name in semicolons makes the match exact: "NodeID" becomes
                        // ";nodeid;" and is skipped, a column named ParentNodeID is also listed
                        // and skipped, and "ArticleTitle" becomes ";articletitle;", is not listed,
                        // and is copied.
                        if (Strings.InStr(excludedColumns, ";" + column.ColumnName.ToLower() + ";", CompareMethod.Binary) == 0)
                        {
                            ParentNode.SetValue(column.ColumnName, defaultValuesNode.DataRow[column.ColumnName]);
                        }
                    }

                }
            }
            else
            {
                // NodeID, idpath and the checkout user are read from the node selected from the
                // tree before it may be replaced by a version below. This means permissions and
                // links always refer to the tree node itself.
                ParentNode = TreeProvider.SelectSingleNode(SelectPath, SelectPathType);
                NodeID = Convert.ToInt32(ParentNode.GetValue("NodeID"));
                idpath = Convert.ToString(ParentNode.GetValue("idpath"));
                CheckedOutByUserID = Convert.ToInt32(ParentNode.GetValue("CheckedOutByUserID"));
                if (UseVersioning())
                {
                    // For a versioned class, the form edits the checked-out version from version
                    // history. When GetVersion returns null, the node selected from the tree is
                    // kept.
                    dataNode = verManager.GetVersion(Convert.ToInt32(ParentNode.GetValue("CheckedOutVersionHistoryID")));
                }
                if (dataNode != null)
                {
                    ParentNode = dataNode;
                }

                // The class name is taken from the node actually being edited, so its default form
                // is used.
                if (FormName + "" == "")
                {
                    FormName = ParentNode.ClassName + ".default";
                }
            }

            //--- get form definition ---

            DataRow classDR = ClassInformationProvider.GetClassRow(GetClassName(), TreeProvider);
            // A coupled class loads its own form named by the three parts of FormName. Other
            // classes use the root default form. Both paths start at the CMSMetadataFolder app
            // setting and are mapped to physical paths.
            if (Convert.ToBoolean(classDR["IsCoupledClass"]))
            {
                formXmlData.Load(Page.MapPath(ConfigurationManager.AppSettings["CMSMetadataFolder"] + @"/" + FormName.Split('.')[0] + @"/" + FormName.Split('.')[1] + @"/forms/" + FormName.Split('.')[2] + @".config"));
            }
            else
            {
                formXmlData.Load(Page.MapPath(ConfigurationManager.AppSettings["CMSMetadataFolder"] + "/cms/root/forms/default.config"));
            }


            //--- modification of formdefinition ---

            //NodeName
            if (MetadataProvider.GetSettingsValue(GetClassName(), "nodenamesourceattribute") + "" == "")
            {
                XmlNode node = null;
                node = formXmlData.CreateNode(XmlNodeType.Element, "", "field", "");
                node.Attributes.Append(formXmlData.CreateAttribute("", "column", ""));
                node.Attributes.Append(formXmlData.CreateAttribute("", "columnsize", ""));
                node.Attributes.Append(formXmlData.CreateAttribute("", "visible", ""));
                node.Attributes.Append(formXmlData.CreateAttribute("", "columntype", ""));
                node.Attributes.Append(formXmlData.CreateAttribute("", "fieldtype", ""));
                node.Attributes.Append(formXmlData.CreateAttribute("", "fieldcaption", ""));
                node.Attributes.Append(formXmlData.CreateAttribute("", "allowempty", ""));
                node.Attributes.Append(formXmlData.CreateAttribute("", "fielddescription", ""));
                node.Attributes["column"].Value = "NodeName";
                // The 30-character size matches the truncation SaveDataToDB applies when it
                // derives NodeName from the source attribute.
                node.Attributes["columnsize"].Value = "30";
                node.Attributes["visible"].Value = "true";
                node.Attributes["columntype"].Value = "text";
                node.Attributes["fieldtype"].Value = "textbox";
                node.Attributes["allowempty"].Value = "false";
                node.Attributes["fieldcaption"].Value = ResMan.GetString("CMSForm.NodeName");
                node.Attributes["fielddescription"].Value = ResMan.GetString("CMSForm.NodeNameDescription");
                // Inserts NodeName as the first field. If the definition has no fields, it is
                // appended.
                if (formXmlData.DocumentElement.ChildNodes.Count > 0)
                {
                    formXmlData.DocumentElement.InsertBefore(node, formXmlData.DocumentElement.ChildNodes[0]);
                }
                else
                {
                    formXmlData.DocumentElement.AppendChild(node);
                }
            }



            // Appending publish from/to fields to the end of the form except some special forms
            if ((MetadataProvider.GetSettingsValue(GetClassName(), "usepublishfromtofields") + "") != "false")
            {
                XmlNode publishFromNode = null;
                publishFromNode = formXmlData.CreateNode(XmlNodeType.Element, "", "field", "");
                publishFromNode.Attributes.Append(formXmlData.CreateAttribute("", "column", ""));
                publishFromNode.Attributes.Append(formXmlData.CreateAttribute("", "columnsize", ""));
                publishFromNode.Attributes.Append(formXmlData.CreateAttribute("", "visible", ""));
                publishFromNode.Attributes.Append(formXmlData.CreateAttribute("", "columntype", ""));
                publishFromNode.Attributes.Append(formXmlData.CreateAttribute("", "fieldtype", ""));
                publishFromNode.Attributes.Append(formXmlData.CreateAttribute("", "fieldcaption", ""));
                publishFromNode.Attributes.Append(formXmlData.CreateAttribute("", "allowempty", ""));
                publishFromNode.Attributes.Append(formXmlData.CreateAttribute("", "fielddescription", ""));
                publishFromNode.Attributes["column"].Value = "PublishFrom";
                // No columnsize value is set, so the attribute is present but empty for these
                // calendar fields.
                publishFromNode.Attributes["visible"].Value = "true";
                publishFromNode.Attributes["columntype"].Value = "datetime";
                publishFromNode.Attributes["fieldtype"].Value = "calendar";
                publishFromNode.Attributes["allowempty"].Value = "true";
                publishFromNode.Attributes["fieldcaption"].Value = ResMan.GetString("CMSForm.PublishFromCaption");
                publishFromNode.Attributes["fielddescription"].Value = ResMan.GetString("CMSForm.PublishFromDescription");
                // Appended after every other field, so the publish window always comes at the end
                // of the form.
                formXmlData.DocumentElement.AppendChild(publishFromNode);

                XmlNode publishToNode = null;
                publishToNode = formXmlData.CreateNode(XmlNodeType.Element, "", "field", "");
                publishToNode.Attributes.Append(formXmlData.CreateAttribute("", "column", ""));
                publishToNode.Attributes.Append(formXmlData.CreateAttribute("", "columnsize", ""));
                publishToNode.Attributes.Append(formXmlData.CreateAttribute("", "visible", ""));
                publishToNode.Attributes.Append(formXmlData.CreateAttribute("", "columntype", ""));
                publishToNode.Attributes.Append(formXmlData.CreateAttribute("", "fieldtype", ""));
                publishToNode.Attributes.Append(formXmlData.CreateAttribute("", "fieldcaption", ""));
                publishToNode.Attributes.Append(formXmlData.CreateAttribute("", "allowempty", ""));
                publishToNode.Attributes.Append(formXmlData.CreateAttribute("", "fielddescription", ""));
                publishToNode.Attributes["column"].Value = "PublishTo";
                publishToNode.Attributes["visible"].Value = "true";
                publishToNode.Attributes["columntype"].Value = "datetime";
                publishToNode.Attributes["fieldtype"].Value = "calendar";
                publishToNode.Attributes["allowempty"].Value = "true";
                publishToNode.Attributes["fieldcaption"].Value = ResMan.GetString("CMSForm.PublishToCaption");
                publishToNode.Attributes["fielddescription"].Value = ResMan.GetString("CMSForm.PublishToDescription");
                formXmlData.DocumentElement.AppendChild(publishToNode);
            }

            //--- create controls ---

            // display versioning info only for edit mode
            if (DisplayVersioningInfo && UseVersioning() && FormMode == FormModeEnum.Update)
            {
                this.Controls.Add(new LiteralControl("<div class=\"VersioningAndWorkflowInfo\">"));
                mainVersioningInfoLabel.ID = "mainVersioningInfoLabel";
                mainVersioningInfoLabel.CssClass = "EditingFormInfoLabel";
                this.Controls.Add(mainVersioningInfoLabel);

                this.Controls.Add(new LiteralControl(" "));
                mainVersioningSaveLink.ID = "mainVersioningSaveLink";
                mainVersioningSaveLink.CssClass = "EditingFormInfoLabel";
                // Hidden at first. The checkout decision below shows it only when the current user
                // may edit.
                mainVersioningSaveLink.Visible = false;
                mainVersioningSaveLink.Text = ResMan.GetString("CMSForm.SaveAndCheckIn");
                mainVersioningSaveLink.Click += new System.EventHandler(this.SaveAndCheckIn);
                this.Controls.Add(mainVersioningSaveLink);

                this.Controls.Add(separator);

                mainWorkflowInfoLabel.ID = "mainWorkflowInfoLabel";
                mainWorkflowInfoLabel.CssClass = "EditingFormInfoLabel";
                this.Controls.Add(mainWorkflowInfoLabel);

                this.Controls.Add(new LiteralControl(" "));
                mainWorkflowSaveLink.Visible = false;
                mainWorkflowSaveLink.ID = "mainWorkflowSaveLink";
                // When check-in/check-out is off, this link saves and then publishes. Otherwise it
                // only leads to the workflow step page. SaveAndPublish branches on the same
                // setting.
                if (ConfigurationManager.AppSettings["CMSUseCheckinCheckout"] == "false")
                {
                    mainWorkflowSaveLink.Text = ResMan.GetString("CMSForm.SaveAndPublish");
                }
                else
                {
                    mainWorkflowSaveLink.Text = ResMan.GetString("CMSForm.WorkflowStepInfoLink");
                }
                mainWorkflowSaveLink.CssClass = "EditingFormInfoLabel";
                mainWorkflowSaveLink.Click += new System.EventHandler(this.SaveAndPublish);
                this.Controls.Add(mainWorkflowSaveLink);

                this.Controls.Add(new LiteralControl("</div>"));
            }


            // The error and info labels are always added, because SaveDataToDB and
            // InvokeOnValidationFailedEvent look them up by these IDs.
            mainErrorLabel.ID = "mainErrorLabel";
			mainErrorLabel.CssClass = "EditingFormErrorLabel";
			this.Controls.Add(mainErrorLabel);
			mainErrorLabel.Text = "";

			mainInfoLabel.ID = "mainInfoLabel";
			mainInfoLabel.CssClass = "EditingFormInfoLabel";
			this.Controls.Add(mainInfoLabel);
			mainInfoLabel.Text = "";

			//--- create basic form ---

			mBasicForm = new BasicForm(ParentNode.DataRow);
            mBasicForm.TreeProvider = this.TreeProvider;
            mBasicForm.DisplayCloseWindowButton = DisplayCloseWindowButton;
			mBasicForm.UseVersioning = UseVersioning();
			mBasicForm.IsInsertMode = (FormMode == FormModeEnum.Insert);
			mBasicForm.FreeTextBoxSupportFolder = FreeTextBoxSupportFolder;
			mBasicForm.FolderPath = GetFolderPath();
			
			// BasicForm's own OnAfterSave is what starts the database write in SaveDataToDB. This
			// control's OnAfterSave is raised later, only after that write succeeds.
			mBasicForm.OnAfterSave += new BasicForm.OnAfterSaveEventHandler(SaveDataToDB);
			mBasicForm.OnBeforeValidate += new BasicForm.OnBeforeValidateEventHandler(InvokeOnBeforeValidateEvent);
			mBasicForm.OnAfterValidate += new BasicForm.OnAfterValidateEventHandler(InvokeOnAfterValidateEvent);
			mBasicForm.OnValidationFailed += new BasicForm.OnValidationFailedEventHandler(InvokeOnValidationFailedEvent);
             mBasicForm.OnCheckPermissions +=new BasicForm.OnCheckPermissionsEventHandler(InvokeOnCheckPermissions);
			// Assigned after every change to the definition, so the added NodeName and publish
			// fields are part of the form.
			mBasicForm.FormXML = formXmlData.OuterXml;
			
			// Added after the labels, so the status messages render above the form.
			this.Controls.Add(mBasicForm);

            //--- versioning ----

            // skip insert mode
            bool bUserCanApprove = false;
            string stepName = null;
			if (UseVersioning() && NodeID > 0)
            {
				workflowStepInfo = workflowManager.GetStepInfo(NodeID);
				// Uses the NodeID from ParentNode, which at this point may be the version node
				// loaded from history.
				bUserCanApprove = workflowManager.CanUserApprove(Convert.ToInt32(ParentNode.GetValue("NodeID")));
                // Lower-cased and trimmed so it can be compared with "edit" and "published" below.
                stepName = Convert.ToString(workflowStepInfo.GetValue("StepName")).ToLower().Trim();
            }
            // skip uncheckedout documents
            if (UseVersioning() && FormMode != FormModeEnum.Insert)
            {
				if (CheckedOutByUserID == 0 && ConfigurationManager.AppSettings["CMSUseCheckinCheckout"] != "false")
                {
                    // document is not checked out
                    mainVersioningInfoLabel.Text = Strings.Replace(ResMan.GetString("CMSForm.CheckOutFirst"), "{%link%}", "<a href=\"lock.aspx?idpath=" + idpath + "&returnback=true\">", 1, -1, CompareMethod.Binary);
                    BasicForm.btnOK.Enabled = false;
                    BasicForm.Enabled = false;
                }
				else if (CheckedOutByUserID == TreeProvider.UserID || ConfigurationManager.AppSettings["CMSUseCheckinCheckout"] == "false" && (bUserCanApprove || stepName == "edit" || stepName == "published"))
                {
                    // document is checked out by current user
                    mainVersioningInfoLabel.Text = ResMan.GetString("CMSForm.CanEditCheckedOutDocument");
                    BasicForm.btnOK.Enabled = true;
                    BasicForm.Enabled = true;
                    mainVersioningSaveLink.Visible = true;

                }
                else
                {
                    // document is checked out by another user
					mainVersioningInfoLabel.Text = Strings.Replace(ResMan.GetString("CMSForm.CanNotEditCheckedOutDocument"), "{%link%}", "<a href=\"lock.aspx?idpath=" + idpath + "\">", 1, -1, CompareMethod.Binary);
                    BasicForm.btnOK.Enabled = false;
                    BasicForm.Enabled = false;
                }

			    // hide versioning information
                if (ConfigurationManager.AppSettings["CMSUseCheckinCheckout"] == "false")
                {
                    mainVersioningInfoLabel.Visible = false;
                    mainVersioningSaveLink.Visible = false;
                    separator.Visible = false;
                }
                mainWorkflowInfoLabel.Text = Strings.Replace(ResMan.GetString("CMSForm.WorkflowStepInfo"), "{%stepname%}", Convert.ToString(workflowStepInfo.GetValue("StepDisplayName")), 1, -1, CompareMethod.Binary);
                // The workflow link is offered only for documents nobody has checked out. A
                // published document qualifies only when the setting, trimmed and compared
                // case-insensitively, is "false".
                if (CheckedOutByUserID == 0 && (stepName != "published" || (stepName == "published" && ConfigurationManager.AppSettings["CMSUseCheckinCheckout"] != null && ConfigurationManager.AppSettings["CMSUseCheckinCheckout"].ToLower().Trim() == "false")))
                {
					// Shown when check-in/check-out is on (setting missing or not "false"), or
					// when it is off and the user can approve or the step is edit or published.
					// Otherwise a cannot-approve note is appended to the step label.
					if ((ConfigurationManager.AppSettings["CMSUseCheckinCheckout"] == null || ConfigurationManager.AppSettings["CMSUseCheckinCheckout"].Trim().ToLower() != "false") || (ConfigurationManager.AppSettings["CMSUseCheckinCheckout"] == "false" && (bUserCanApprove || stepName == "edit" || stepName == "published")))
                    {
                        mainWorkflowSaveLink.Visible = true;
                    }
                    else
                    {
                        mainWorkflowInfoLabel.Text += " " + ResMan.GetString("CMSForm.WorkflowCannotApprove");
                    }
                }
            }

            // Raise the OnAfterDataLoad event if it's registered
            if (OnAfterDataLoad != null)
            {
                // Handlers run after the form is built, so they can adjust BasicForm or the labels
                // before rendering.
                OnAfterDataLoad();
            }
            // Stops the processing if it is desired by the event handler
            if (StopProcessing)
            {
                // Only BasicForm is stopped here. The controls already built stay in the tree.
                BasicForm.StopProcessing = true;
            }

            
		}

		/// <summary>
		/// Renders properly control content (class HTML will be ignored).
		/// </summary>
		/// <param name="output"></param>
		protected override void Render(HtmlTextWriter output)
		{
			// Do not render CMSForm content
			if (this.Context == null)
			{
				// Without an HttpContext, for example on a design surface, only a placeholder text
				// is written.
				output.Write("CMSForm Control");
				return;
			}
			base.Render(output);
		}

        /// <summary>
        /// Outer element of the control - div or span depending on the CMSControlElement setting.
        /// </summary>
        protected override HtmlTextWriterTag TagKey
        {
            get
            {
                // Uses a div only when CMSControlElement is "div", compared case-insensitively
                // after trimming. Any other value, or none, gives a span.
                if (ConfigurationManager.AppSettings["CMSControlElement"] != null && ConfigurationManager.AppSettings["CMSControlElement"].ToLower().Trim() == "div")
                {
                    return HtmlTextWriterTag.Div;
                }
                return HtmlTextWriterTag.Span;
            }
        }
		#endregion
		
		#region "Saving - publish methods"
		/// <summary>
		/// This function is attached to OnAfterSave event of basic form.
		/// </summary>
		protected void SaveDataToDB()
		{
			// Both labels are cleared first, so messages from an earlier attempt do not stay
			// visible after this save.
			VersionManager verManager = new VersionManager(this.TreeProvider);
			
			TreeNode checkedOutNode = null;

			((System.Web.UI.WebControls.Label)this.FindControl("mainInfoLabel")).Text = "";
			((System.Web.UI.WebControls.Label)this.FindControl("mainErrorLabel")).Text = "";

            // Raise the OnCheckPermissions event if it's registered
            if (OnCheckPermissions != null)
            {
                // Permissions are checked before OnBeforeSave. Either handler can cancel the save
                // by setting StopProcessing.
                OnCheckPermissions();
            }
            // Stops the processing if it is desired by the event handler
            if (StopProcessing)
            {
                BasicForm.StopProcessing = true;
                return;
            }

            // Raise the OnBeforeSave event if it's registered
            if (OnBeforeSave != null)
            {
                OnBeforeSave();
            }
            // Stops the processing if it is desired by the event handler
            if (StopProcessing)
            {
                BasicForm.StopProcessing = true;
                return;
            }

			// Data
			TreeNode ParentNode = null;
			DataColumn column = null;

            // Create or update document in Database
			if (FormMode == FormModeEnum.Insert)
			{
				// Insert starts from a blank node. All its values come from BasicForm's row below.
				ParentNode = new TreeNode(GetClassName(),this.TreeProvider);
			}
			else
			{
				// The node is reloaded rather than reusing the one from LoadForm, so the save
				// works on current database state.
				ParentNode = TreeProvider.SelectSingleNode(SelectPath,SelectPathType);
                if (UseVersioning())
                {
                    // The node selected from the tree is kept in checkedOutNode, because its
                    // checkout columns are copied onto the version before that version is saved.
                    checkedOutNode = ParentNode;
                    ParentNode = verManager.GetVersion(Convert.ToInt32(ParentNode.GetValue("CheckedOutVersionHistoryID")));
                    if (ParentNode == null)
                    {
                        ParentNode = checkedOutNode;
                    }
                }
				// Nothing is saved when the path no longer resolves to a node, and no message is
				// shown.
				if (ParentNode == null)
				{
					return;
				}
			}

            // set all basic form values to parent node
			foreach (DataColumn column_loopVariable in mBasicForm.DataRow.Table.Columns)
			{
				column = column_loopVariable;
				ParentNode.SetValue(column.ColumnName, mBasicForm.DataRow[column.ColumnName]);
			}

               // set nodename by specified attribute
			if (MetadataProvider.GetSettingsValue(GetClassName(), "nodenamesourceattribute") + "" != "")
			{
				// The value of the attribute named by the setting becomes NodeName, cut to 30
				// characters. For example, a 42-character title is stored as its first 30
				// characters.
				ParentNode.SetValue("NodeName",Strings.Left(Convert.ToString(ParentNode.GetValue(MetadataProvider.GetSettingsValue(GetClassName(), "nodenamesourceattribute"))) + "" ,30));
			}


            //PUBLISH

			try
			{
				if (FormMode == FormModeEnum.Insert)
				{
					// SelectPath still holds the parent path here, so the new document is created
					// under it.
					ParentNode.Insert(SelectPath,SelectPathType);

                    #region "Multilingual"

                    // Copy file to the attachments folder
                    if (Functions.UseMultilingualSupport() && (string.Concat(DefaultValuesIdPath, "") != "") && (GetClassName().ToLower() == "cms.file"))
                    {
                        TreeNode DefaultValuesNode = TreeProvider.SelectSingleNode(DefaultValuesIdPath, TreePathTypeEnum.Explicit);
                        if (string.Concat(Convert.ToString(DefaultValuesNode.GetValue("FileName")), "") == string.Concat(Convert.ToString(ParentNode.GetValue("FileName")), ""))
                        {
                            string FileName = Convert.ToString(DefaultValuesNode.GetValue("FileName"));
                            if (string.Concat(FileName, "") != "")
                            {
                                string FolderPath = GetFolderPath();
                                if (!FolderPath.EndsWith("\\"))
                                {
                                    FolderPath = FolderPath + @"\";
                                }
                                // Takes the first segment of the new node's alias path. For
                                // example, FileName "report.pdf" and AliasPath
                                // "/en-us/Files/report" give Part "en-us" and NewFileName
                                // "report_en-us.pdf".
                                string Part = Convert.ToString(ParentNode.GetValue("AliasPath")).Split('/')[1];
                                string NewFileName = System.IO.Path.GetFileNameWithoutExtension(FileName) + "_" + Part + System.IO.Path.GetExtension(FileName);
                                string NewFilePath = FolderPath + NewFileName;

                                // Condition if file exists
                                if (System.IO.File.Exists(NewFilePath))
                                {
                                    int counter = 0;
                                    // When that name is taken, a counter is added until a free
                                    // name is found: "report_en-us_1.pdf", then
                                    // "report_en-us_2.pdf", and so on.
                                    while (System.IO.File.Exists(NewFilePath))
                                    {
                                        counter += 1;
                                        NewFileName = System.IO.Path.GetFileNameWithoutExtension(FileName) + "_" + Part + "_" + counter + System.IO.Path.GetExtension(FileName);
                                        NewFilePath = FolderPath + NewFileName;
                                    }
                                }
                                // FileName and NodeName are both set to the new name and saved to
                                // the node before the physical file is copied.
                                ParentNode.SetValue("FileName", NewFileName);
								ParentNode.SetValue("NodeName", NewFileName);
                                ParentNode.Update();

                                string OldFilePath = FolderPath + FileName;
                                if (System.IO.File.Exists(OldFilePath) && !System.IO.File.Exists(NewFilePath))
                                {
                                    System.IO.File.Copy(OldFilePath, NewFilePath, true);
                                }
                            }
                        }
                    }
                    #endregion

					// A new versioned document is checked out so that a version exists. When
					// check-in/check-out is off it is checked in right away, so it is not left
					// locked.
					if (UseVersioning())
					{
						verManager.CheckOut(Convert.ToInt32(ParentNode.GetValue("NodeID")),"");
                        if (ConfigurationManager.AppSettings["CMSUseCheckinCheckout"] != null && ConfigurationManager.AppSettings["CMSUseCheckinCheckout"] == "false")
                        {
                            verManager.CheckIn(Convert.ToInt32(ParentNode.GetValue("NodeID")), "", "");
                        }
					}
					
					// Switches the control to editing the new node through its explicit IDPath.
					// Later postbacks, and the rebuild below, then load it in update mode.
					SelectPath = Convert.ToString(ParentNode.GetValue("IDPath"));
					SelectPathType = TreePathTypeEnum.Explicit;
					FormMode = FormModeEnum.Update;
					mBasicForm.IsInsertMode = false;
					
					// Load data from BD
					mBasicForm.LoadData(ParentNode.DataRow);
				}
				else
				{
					if (UseVersioning())
					{
                        try
                        {
                            // The optional implicit checkout, the version save and the optional
                            // check-in run in one transaction, so either all of them take effect
                            // or none do.
                            TreeProvider.Connection.DataConnection.Open();
                            TreeProvider.Connection.DataConnection.BeginTransaction();
                            if (ConfigurationManager.AppSettings["CMSUseCheckinCheckout"] == "false")
                            {
                                // With check-in/check-out off, users never check out by hand, so
                                // the save checks the document out itself.
                                verManager.CheckOut(Convert.ToInt32(ParentNode.GetValue("NodeID")), "");
                            }
                            // The checkout columns come from the node selected from the tree,
                            // replacing any values the copy from the form row placed there.
                            ParentNode.SetValue("CheckedOutByUserID", checkedOutNode.GetValue("CheckedOutByUserID"));
                            ParentNode.SetValue("CheckedOutWhen", checkedOutNode.GetValue("CheckedOutWhen"));
                            ParentNode.SetValue("CheckedOutVersionHistoryID", checkedOutNode.GetValue("CheckedOutVersionHistoryID"));

                            verManager.SaveVersion(ParentNode);
                            if (ConfigurationManager.AppSettings["CMSUseCheckinCheckout"] == "false")
                            {
                                verManager.CheckIn(Convert.ToInt32(ParentNode.GetValue("NodeID")), "", "");
                            }

                            TreeProvider.Connection.DataConnection.CommitTransaction();
                            TreeProvider.Connection.DataConnection.Close();
                        }
                        catch(Exception ex)
                        {
                            // The transaction is rolled back and the connection closed, then the
                            // exception is passed on to the outer catch, which shows the error.
                            TreeProvider.Connection.DataConnection.RollbackTransaction();
                            TreeProvider.Connection.DataConnection.Close();
                            throw ex;
                        }

					}
                    else
                    {
                        // A class without versioning is written directly to the node.
                        ParentNode.Update();
                    }
				}

                // Raise the OnAfterSave event if it's registered
                if (OnAfterSave != null)
                {
                    // Raised only after a successful write. A handler that stops processing also
                    // skips the rebuild and the success message.
                    OnAfterSave();
                }
                // Stops the processing if it is desired by the event handler
                if (StopProcessing)
                {
                    BasicForm.StopProcessing = true;
                    return;
                }

				// recreate child controls
				((Control)this).Controls.Clear();
				CreateChildControls();
				
				// show information
				((Label)this.FindControl("mainInfoLabel")).Text = ResMan.GetString("CMSForm.ChangesSaved");
			}
			catch (Exception ex)
			{
				((Label)this.FindControl("mainErrorLabel")).Text = ResMan.GetString("CMSForm.ErrorDuringSave") + ex.Message;
                // Raise the OnSaveFailed event if it's registered
                if (OnSaveFailed != null)
                {
                    OnSaveFailed();
                }
                // Stops the processing if it is desired by the event handler
                if (StopProcessing)
                {
                    BasicForm.StopProcessing = true;
                    return;
                }
			}

		}
		#endregion

		#region "Event invocation methods"
		/// <summary>
		/// Forwards BasicForm's permission check to this control's OnCheckPermissions handlers.
		/// </summary>
		protected void InvokeOnCheckPermissions()
		{
            // Raise the OnCheckPermissions event if it's registered
            if (OnCheckPermissions != null)
            {
                OnCheckPermissions();
            }
		}
		/// <summary>
		/// Forwards BasicForm's pre-validation step to this control's OnBeforeValidate handlers.
		/// </summary>
		protected void InvokeOnBeforeValidateEvent()
		{
            // Raise the OnBeforeValidate event if it's registered
            if (OnBeforeValidate != null)
            {
                OnBeforeValidate();
            }
		}
		/// <summary>
		/// Forwards BasicForm's post-validation step to this control's OnAfterValidate handlers.
		/// </summary>
		protected void InvokeOnAfterValidateEvent()
		{
            // Raise the OnAfterValidate event if it's registered
            if (OnAfterValidate != null)
            {
                OnAfterValidate();
            }
		}
		/// <summary>
		/// Shows the general validation message in this control's error label before the handlers
		/// run.
		/// </summary>
		protected void InvokeOnValidationFailedEvent()
		{
			((Label)this.FindControl("mainErrorLabel")).Text = ResMan.GetString("CMSForm.ErrorValidationError");
            // Raise the OnValidationFailed event if it's registered
            if (OnValidationFailed != null)
            {
                OnValidationFailed();
            }
		}
		#endregion

		#region "Common control methods"
		/// <summary>
		/// Parses class name from page
		/// </summary>
		protected string GetClassName()
		{
			// When FormName is empty, the class name is read from the node at SelectPath, and
			// FormName is set to "<class>.default" as a side effect. Otherwise the first two parts
			// are used: "cms.file.default" gives "cms.file".
			if (FormName + "" == "")
			{
				TreeNode node = TreeProvider.SelectSingleNode(SelectPath, SelectPathType);
				FormName = node.ClassName + ".default";
				return node.ClassName;
			}
			else
			{
				return FormName.Split('.')[0] + @"." + FormName.Split('.')[1];
			}
		}


		/// <summary>
		/// Returns true if class uses versioning
		/// </summary>
		protected bool UseVersioning()
		{
			// The class row is read once per instance, and the result is kept in pUseVersioning
			// for later calls.
			bool useVers = false;
			if (pUseVersioning == -1)
			{
				// classname from FormName
				DataRow classDR = ClassInformationProvider.GetClassRow(GetClassName(), TreeProvider);
				if (Convert.ToBoolean(classDR["UseVersioning"]))
				{
					pUseVersioning = 1;
					useVers = true;
				}
				else
				{
					pUseVersioning = 0;
					useVers = false;
				}
			}
			else if (pUseVersioning == 1)
			{
				useVers = true;
			}
			else
			{
				useVers = false;
			}

			return useVers;
		}

		
		/// <summary>
		/// Returns aliaspath
		/// </summary>
		protected string GetAliasPath()
		{
			// Both branches give the folder that holds the document. In insert mode SelectPath is
			// the parent itself. In update mode the edited node's parent path is used.
			TreeNode node = null;

			node = TreeProvider.SelectSingleNode(SelectPath, SelectPathType);
			if (FormMode == FormModeEnum.Insert)
			{
				return Convert.ToString(node.GetValue("aliaspath"));
			}
			else
			{
				return node.GetParentPath(TreePathTypeEnum.Alias);
			}
			
		}
		
		
		/// <summary>
		/// Returns aliaspath
		/// </summary>
		protected string GetAliasPathWithoutCulture()
		{
            // On a multilingual site the first alias segment is removed. For example,
            // "/en-us/files/docs" splits into "", "en-us", "files", "docs", the upper bound 3 is
            // at least 2, and Substring(6) gives "/files/docs". A path such as "/en-us" has upper
            // bound 1 and gives "/".
            if (ConfigurationManager.AppSettings["CMSUseMultilingualSupport"] != null && ConfigurationManager.AppSettings["CMSUseMultilingualSupport"].ToLower() == "true")
            {
                string path = GetAliasPath();
                if (path.Split('/').GetUpperBound(0) >= 2)
                {
                    return path.Substring(path.Split('/')[1].Length + 1);
                }
                else
                {
                    return "/";
                }
            }
            else
            {
                return GetAliasPath();
            }
		}
		#endregion

		#region "Versioning / workflow publishing"
		protected void SaveAndCheckIn(object sender, EventArgs e)
		{
			// Passes the lock.aspx URL, with returnback, to BasicForm.SaveData, so the save runs
			// through BasicForm's normal path and ends in SaveDataToDB.
			mBasicForm.SaveData("lock.aspx?idpath=" + idpath + "&returnback=true");
		}
		
		/// <summary>
		/// Saves data and redirects to publish.aspx
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		protected void SaveAndPublish(object sender, EventArgs e)
		{
            // With check-in/check-out off, the data is saved first and the publish.aspx URL is
            // passed along. Otherwise the browser is sent to publish.aspx without saving.
            if (ConfigurationManager.AppSettings["CMSUseCheckinCheckout"] == "false")
            {
                mBasicForm.SaveData("publish.aspx?idpath=" + idpath + "&returnback=true");
            }
            else
            {
                HttpContext.Current.Response.Redirect("publish.aspx?idpath=" + idpath + "&returnback=true");
            }
		}
		#endregion
        #endregion

        #region "Default values & path parsing support"

		/// <summary>
		/// Gets folder path - to the node attachments or to the ~/files folder (all files managed through File Manager)
		/// </summary>
		private string GetFolderPath()
		{
			// The base folder is chosen first, then the document's alias path is added. Paths
			// under /files go under the files folder, and all others under the attachments
			// location.
			string basePath = null;
            // check if we are working in file manager
            if (GetAliasPathWithoutCulture().ToLower().Trim().StartsWith("/files"))
            {
                // CMSFilesFolder is used when it is set and not empty. Otherwise ~/files is used.
                if ((ConfigurationManager.AppSettings["CMSFilesFolder"] != null) && (string.Concat(ConfigurationManager.AppSettings["CMSFilesFolder"], "") != ""))
                {
                    basePath = this.Context.Server.MapPath(ConfigurationManager.AppSettings["CMSFilesFolder"]);
                }
                else
                {
                    basePath = this.Context.Server.MapPath("~/files");
                }
            }
            else
            {
                // CMSWebApplicationVirtualPath used for setting older installations where structure looks like company/application/CMSInSite + CMSAttachmentsFolder in web.config is not set
                if ((ConfigurationManager.AppSettings["CMSAttachmentsFolder"] != null) && string.Concat(ConfigurationManager.AppSettings["CMSAttachmentsFolder"].Trim(), "") != "")
                {
                    // A value starting with "/" or "~" is treated as virtual and mapped. Any other
                    // value is used as a physical path as it is.
                    if (ConfigurationManager.AppSettings["CMSAttachmentsFolder"].StartsWith("/") || ConfigurationManager.AppSettings["CMSAttachmentsFolder"].StartsWith("~"))
                    {
                        basePath = this.Context.Server.MapPath(ConfigurationManager.AppSettings["CMSAttachmentsFolder"]);
                    }
                    else
                    {
                        basePath = ConfigurationManager.AppSettings["CMSAttachmentsFolder"];
                    }
                }
                else if (ConfigurationManager.AppSettings["CMSWebApplicationVirtualPath"] != null && string.Concat(ConfigurationManager.AppSettings["CMSWebApplicationVirtualPath"].Trim(), "") != "")
                {
                    basePath = this.Context.Server.MapPath(ConfigurationManager.AppSettings["CMSWebApplicationVirtualPath"]);
                }
                else
                {
                    basePath = this.Context.Server.MapPath("~");
                }

            }




            // One trailing backslash is removed, so adding a path that starts with "/" does not
            // produce a double separator.
            if (basePath.EndsWith("\\"))
            {
                basePath = basePath.Substring(0, basePath.Length - 1);
            }
			// create sub path
            if (GetAliasPathWithoutCulture().ToLower().Trim().StartsWith("/files"))
            {
                // The "/files" prefix (6 characters) is dropped because the base already points at
                // the files folder. For example, "/files/docs/img" with ~/files mapped to
                // C:\site\files gives C:\site\files\docs\img.
                basePath += GetAliasPathWithoutCulture().Substring(Strings.Len("/files")).Replace('/', '\\');
            }
            else
            {
                // For attachments the whole alias path, without culture, is appended with
                // backslashes. For example, "/news/2020" under C:\site gives C:\site\news\2020.
                basePath += GetAliasPathWithoutCulture().Replace('/', '\\');
            }

			// return path
			return basePath;
		}
        #endregion
    }
}
