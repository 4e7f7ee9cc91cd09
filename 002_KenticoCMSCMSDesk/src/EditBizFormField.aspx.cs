/*
 * Lets a user add one new field to a form, or change an existing one, and keeps three things in
 * step: the form's field XML in a default.config file, a column in the form's database table, and,
 * for new fields, the generated schema and queries. Page_Load reads the form id and field name
 * from the query string, loads the form record, and then loads the field XML from disk. On the
 * first request in edit mode it also fills the controls from the matching field node. The
 * PreRender handlers show or hide the option panels to match the type chosen in drpFieldType.
 * btnOK_Click runs ValidateForm and then builds the field node and its settings child from the
 * controls. It then adds or alters the table column through AlterTableColumn, calls
 * CreateFormFiles only for new fields, saves the XML and redirects. FormID, FieldName, FormName,
 * TableName and FormXml are set in Page_Load on every request and are read by the click handler,
 * which ASP.NET runs after Load.
 */
using System;
using System.IO;
using System.Xml;
using System.Collections;
using System.Data;
using System.Data.SqlClient;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

using Kentico.CMS.DataEngine;
using Kentico.CMS.IDataConnectionLibrary;
using Kentico.CMS.MetadataEngine;

namespace Kentico.CMS.CMSDesk {

    /// <summary>
    /// One page serves both add mode and edit mode. An empty "field" query value means a new field;
    /// any other value names the column being edited. None of the state fields below is kept in
    /// view state, so Page_Load must recompute them before any event handler uses them.
    /// </summary>
    public class EditBizFormField : Page {

        /// <summary>
        /// Controls declared in the page markup and bound by name; their labels are filled from
        /// ResMan on every request.
        /// </summary>
        protected Label lblHeader;
        protected Label lblInfo;
        protected Label lblError;
        protected Label lblFieldDisplayName;
        protected TextBox txtFieldDisplayName;
        protected Label lblFieldName;
        protected TextBox txtFieldName;
        protected Label lblFieldType;
        protected DropDownList drpFieldType;
        protected CheckBox chkAllowEmpty;
        protected Label lblAllowEmpty;
        protected Button btnOK;
        protected Button btnCancel;
        protected Literal ltlScript;
        /// <summary>
        /// The four option panels are shown or hidden only in their PreRender handlers. Page_Load
        /// turns off their view state, so nothing about their visibility carries over between
        /// requests.
        /// </summary>
        protected Panel pnlCalendar;
        protected Panel pnlDropDownList;
        protected Panel pnlTextBox;
        protected Panel pnlUpload;
        /// <summary>
        /// radOption1 means txtContent holds "value;text" lines that become item elements;
        /// radOption2 means txtContent holds a query that is stored as text in a query element.
        /// </summary>
        protected RadioButton radOption1;
        protected Label lblOption1;
        protected RadioButton radOption2;
        protected Label lblOption2;
        /// <summary>
        /// Holds either the list of options or the query text for the DropDownList, RadioButtons
        /// and MultipleChoice types.
        /// </summary>
        protected TextBox txtContent;
        protected Label lblMaxLength;
        /// <summary>
        /// For TextBox this value becomes the nvarchar size of the column. For TextArea and
        /// HtmlEditor it is stored only as settings/size, because those columns are ntext.
        /// </summary>
        protected TextBox txtMaxLength;
        protected Label lblEditTime;
        protected CheckBox chkEditTime;
        protected Label lblDefaultValue;
        protected TextBox txtDefaultValue;
        protected Label lblDirectoryPath;
        protected TextBox txtDirectoryPath;
        protected Label lblFileTypes;
        protected TextBox txtFileTypes;
        protected Label lblSendNotificationEmails;
        protected CheckBox chkSendNotificationEmails;

        /// <summary>
        /// Empty selects add mode; otherwise it is the column attribute that LoadFormField and
        /// btnOK_Click look up with an XPath query.
        /// </summary>
        protected string FieldName;
        /// <summary>
        /// Parsed from the "id" query value. Zero means no form record is loaded and the form
        /// fields below stay unset.
        /// </summary>
        protected int FormID;
        /// <summary>
        /// Names the form's folder under the metadata path and forms the code name "BizForms." +
        /// FormName.
        /// </summary>
        protected string FormName;
        /// <summary>
        /// Reloaded from disk on every request, so btnOK_Click edits a fresh copy, and only what is
        /// saved back to the file carries over.
        /// </summary>
        protected XmlDocument FormXml;
        /// <summary>
        /// Name of the database table that AlterTableColumn changes and CreateFormFiles reads the
        /// schema from.
        /// </summary>
        protected string TableName;

        /// <summary>
        /// The integer values are the dropdown item values. The PreRender handlers compare the
        /// selected value to the raw numbers 7, 8, 9 and 10 (MultipleChoice, RadioButtons,
        /// Calendar, DropDownList), so renumbering here means changing those checks too. Unknown is
        /// never offered in the dropdown.
        /// </summary>
        private enum FieldTypeEnum : int {
            Unknown = 0,
            TextBox = 1,
            TextArea = 2,
            IntegerNumber = 3,
            DecimalNumber = 4,
            HtmlEditor = 5,
            CheckBox = 6,
            MultipleChoice = 7,
            RadioButtons = 8,
            Calendar = 9,
            DropDownList = 10,
            Upload = 11
        }

        #region Web Form Designer generated code

        /// <summary>
        /// Hooks up all event handlers before base.OnInit raises Init, so Load and the button
        /// clicks reach the handlers below.
        /// </summary>
        protected override void OnInit(EventArgs e) {
            InitializeComponent();
            base.OnInit(e);
        }

        /// <summary>
        /// Subscribes the Load, button Click and panel PreRender handlers. This wiring is the only
        /// way the private handlers in this class get called.
        /// </summary>
        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent() {
            this.Load += new EventHandler(this.Page_Load);
            this.btnCancel.Click += new EventHandler(this.btnCancel_Click);
            this.btnOK.Click += new EventHandler(this.btnOK_Click);
            this.pnlCalendar.PreRender += new EventHandler(this.pnlCalendar_PreRender);
            this.pnlDropDownList.PreRender += new EventHandler(this.pnlDropDownList_PreRender);
            this.pnlUpload.PreRender += new EventHandler(this.pnlUpload_PreRender);
            this.pnlTextBox.PreRender += new EventHandler(this.pnlTextBox_PreRender);
        }

        private void Page_Init(object sender, EventArgs e) {
            InitializeComponent();
        }

        #endregion

        /// <summary>
        /// The permission check comes first, so no query value is parsed and no database access
        /// happens for an unauthorized user.
        /// </summary>
        private void Page_Load(object sender, EventArgs e) {
            if (!Functions.IsAuthorizedPerResource("BizForms.BizForms", "EditForm"))
            {
                // Sends the user to the access-denied page; the return stops the rest of the
                // method if execution continues.
                Functions.RedirectToAccessDenied("BizForms.BizForms", "EditForm");
                return;
            }

            // The dropdown is filled only on the first request, because its items come back from
            // view state on post backs. It must be filled before LoadFormField sets SelectedValue
            // below, since that value has to match an existing item.
            if (!this.IsPostBack) InitFieldTypes();

            // Prefixing "" turns a missing value into an empty string, and int.Parse then throws a
            // FormatException for it, as it does for any non-numeric id.
            this.FormID = int.Parse("" + this.Request.QueryString["id"]);
            // A missing "field" value becomes "", which selects add mode everywhere below.
            this.FieldName = "" + this.Request.QueryString["field"];

            // Messages are hidden at the start of every request, so only an error raised during
            // this request is shown.
            this.lblError.Text = "";
            this.lblError.Visible = false;
            this.lblInfo.Text = "";
            this.lblInfo.Visible = false;
            this.lblHeader.Text = ResMan.GetString("EditBizFormField.Header");
            this.lblFieldDisplayName.Text = ResMan.GetString("EditBizFormField.FieldDisplayName");
            this.lblFieldName.Text = ResMan.GetString("EditBizFormField.FieldName");
            this.lblFieldType.Text = ResMan.GetString("EditBizFormField.FieldType");
            this.lblAllowEmpty.Text = ResMan.GetString("EditBizFormField.AllowEmpty");
            this.lblOption1.Text = ResMan.GetString("EditBizFormField.Option1");
            this.lblOption2.Text = ResMan.GetString("EditBizFormField.Option2");
            this.lblMaxLength.Text = ResMan.GetString("EditBizFormField.MaxLength");
            this.lblEditTime.Text = ResMan.GetString("EditBizFormField.EditTime");
            this.lblDefaultValue.Text = ResMan.GetString("EditBizFormField.DefaultValue");
            this.btnOK.Text = ResMan.GetString("EditBizFormField.OK");
            this.btnCancel.Text = ResMan.GetString("EditBizFormField.Cancel");
            this.lblDirectoryPath.Text = ResMan.GetString("EditBizFormField.DirectoryPath");
            this.lblFileTypes.Text = ResMan.GetString("EditBizFormField.FileTypes");
            this.lblSendNotificationEmails.Text = ResMan.GetString("EditBizFormField.SendNotificationEmails");
            this.pnlCalendar.EnableViewState = false;
            this.pnlDropDownList.EnableViewState = false;
            this.pnlTextBox.EnableViewState = false;
            this.pnlUpload.EnableViewState = false;

            // With id 0 the record lookup is skipped, and FormName, TableName and FormXml keep
            // their default null values.
            if (this.FormID != 0) {
                GeneralConnection mCon = new GeneralConnection(Functions.GetConnectionString());
                // Loads the CMS.BizForm record with this id over a connection built from the
                // configured connection string.
                DataClass mForm = new DataClass("CMS.BizForm", this.FormID, mCon);

                // Both the form name and the table name are needed, for the file paths and for the
                // ALTER statements, so the form XML is loaded only when both exist.
                if (mForm.GetValue("FormName") != null && mForm.GetValue("FormTableName") != null) {

                    this.FormName = Convert.ToString(mForm.GetValue("FormName"));
                    this.TableName = Convert.ToString(mForm.GetValue("FormTableName"));

                    // GetFormXML may write a new default.config as a side effect when the file is
                    // missing or has no fields.
                    this.FormXml = this.GetFormXML();

                    // Controls are filled from the XML only on the first visit in edit mode; on
                    // post backs the posted values stay. Name and type are locked because the edit
                    // path keeps the stored column name and column type and never changes them.
                    if (!this.IsPostBack && "" + this.FieldName != "") {
                        this.LoadFormField();
                        this.txtFieldName.Enabled = false;
                        this.drpFieldType.Enabled = false;
                    }
                }
            }
        }

        /// <summary>
        /// Writes a script block into the literal. When the page renders, the browser calls the
        /// client function GoBack with the form id; nothing is saved.
        /// </summary>
        private void btnCancel_Click(object sender, EventArgs e) {
            this.ltlScript.Text = "<script language=\"javascript\">";
            this.ltlScript.Text += " GoBack(" + this.FormID + "); ";
            this.ltlScript.Text += "</script>";
        }

        /// <summary>
        /// On success this adds or updates the field node, changes the table column, saves
        /// default.config and redirects. On failure it shows the message and saves nothing.
        /// </summary>
        private void btnOK_Click(object sender, EventArgs e) {
            // ValidateForm returns null when valid; prefixing "" makes null and an empty message
            // both count as no error.
            string errorMessage = this.ValidateForm();
            if ("" + errorMessage == "") {
                // The trimmed values are written back into the controls, so every later read in
                // this method sees the trimmed text.
                this.txtFieldName.Text = this.txtFieldName.Text.Trim();
                this.txtFieldDisplayName.Text = this.txtFieldDisplayName.Text.Trim();
                this.txtContent.Text = this.txtContent.Text.Trim();
                this.txtMaxLength.Text = this.txtMaxLength.Text.Trim();

                XmlNode nodeField = null;
                // The dropdown value is the enum's integer as a string, for example "9" for
                // Calendar.
                FieldTypeEnum fieldType = (FieldTypeEnum)int.Parse(this.drpFieldType.SelectedValue);

                // Add mode: build a new field node, create the column, then regenerate the form
                // files.
                if ("" + this.FieldName == "") {
                    //control type
                    string strControlType = null;
                    //size
                    string strSize = null;
                    //sql data type
                    string strType = null;

                    // The new element is appended to the in-memory document at once. If the column
                    // cannot be created, the method returns before the save, so the file on disk
                    // never receives this node.
                    nodeField = FormXml.CreateNode(XmlNodeType.Element, "", "field", "");
                    FormXml.DocumentElement.AppendChild(nodeField);

                    FieldTypeEnum eFieldType = fieldType;
                    // Maps the chosen type to a control type, a column size and a column type, and
                    // AlterTableColumn turns the column type into SQL. For example, DecimalNumber
                    // gives "textbox", "" and "double", which becomes float. The three choice
                    // types and Upload get text of size "500", which becomes nvarchar(500).
                    // TextBox uses the typed max length, so "50" gives nvarchar(50).
                    switch (eFieldType) {
                        case FieldTypeEnum.TextBox:
                            strControlType = "textbox";
                            strSize = this.txtMaxLength.Text;
                            strType = "text";
                            break;

                        case FieldTypeEnum.TextArea:
                            strControlType = "textarea";
                            strSize = "";
                            strType = "longtext";
                            break;

                        case FieldTypeEnum.IntegerNumber:
                            strControlType = "textbox";
                            strSize = "";
                            strType = "integer";
                            break;

                        case FieldTypeEnum.DecimalNumber:
                            strControlType = "textbox";
                            strSize = "";
                            strType = "double";
                            break;

                        case FieldTypeEnum.HtmlEditor:
                            strControlType = "htmlarea";
                            strSize = "";
                            strType = "longtext";
                            break;

                        case FieldTypeEnum.CheckBox:
                            strControlType = "checkbox";
                            strSize = "";
                            strType = "boolean";
                            break;

                        case FieldTypeEnum.MultipleChoice:
                            strControlType = "multiplechoice";
                            strSize = "500";
                            strType = "text";
                            break;

                        case FieldTypeEnum.Calendar:
                            strControlType = "calendar";
                            strSize = "";
                            strType = "datetime";
                            break;

                        case FieldTypeEnum.DropDownList:
                            strControlType = "dropdownlist";
                            strSize = "500";
                            strType = "text";
                            break;

                        case FieldTypeEnum.RadioButtons:
                            strControlType = "radiobuttons";
                            strSize = "500";
                            strType = "text";
                            break;

                        case FieldTypeEnum.Upload:
                            strControlType = "uploadFile";
                            strSize = "500";
                            strType = "text";
                            break;
                    }

                    // Records the column name, control type, size and SQL-side type that
                    // LoadFormField later reads to rebuild the controls.
                    SetAttribute(FormXml, nodeField, "column", this.txtFieldName.Text);
                    SetAttribute(FormXml, nodeField, "fieldtype", strControlType);
                    SetAttribute(FormXml, nodeField, "columnsize", strSize);
                    SetAttribute(FormXml, nodeField, "columntype", strType);
                    SetAttribute(FormXml, nodeField, "defaultvalue", this.txtDefaultValue.Text);

                    // Every field gets a settings element, even when its type adds nothing to it.
                    XmlNode nodeFieldSettings = FormXml.CreateNode(XmlNodeType.Element, "", "settings", "");
                    nodeField.AppendChild(nodeFieldSettings);

                    // The non-short-circuit | evaluates both comparisons, which gives the same
                    // result as ||. An empty max length gives an empty size element.
                    if (fieldType == FieldTypeEnum.HtmlEditor | fieldType == FieldTypeEnum.TextArea) {
                        nodeFieldSettings.InnerXml = "<size>" + this.txtMaxLength.Text + "</size>";
                    }

                    // Only Calendar fields record whether the time part can be edited, as the text
                    // "true" or "false".
                    if (fieldType == FieldTypeEnum.Calendar) {
                        if (this.chkEditTime.Checked)
                            nodeFieldSettings.InnerXml = "<editTime>true</editTime>";
                        else
                            nodeFieldSettings.InnerXml = "<editTime>false</editTime>";
                    }

                    // The first assignment replaces the settings content and the next ones append
                    // to it. The typed path and file types are put in as raw markup, so they are
                    // parsed as XML.
                    if (fieldType == FieldTypeEnum.Upload) {
                        nodeFieldSettings.InnerXml = "<virtualUploadDirectoryPath>" + this.txtDirectoryPath.Text + "</virtualUploadDirectoryPath>";
                        nodeFieldSettings.InnerXml = nodeFieldSettings.InnerXml + "<fileTypes>" + this.txtFileTypes.Text + "</fileTypes>";
                        if (this.chkSendNotificationEmails.Checked) {
                            nodeFieldSettings.InnerXml += "<sendNotificationEmails>true</sendNotificationEmails>";
                        } else {
                            nodeFieldSettings.InnerXml += "<sendNotificationEmails>false</sendNotificationEmails>";
                        }
                    }

                    // The three choice-style types share one data source: either a fixed list of
                    // options or a query.
                    if (fieldType == FieldTypeEnum.DropDownList
                        | fieldType == FieldTypeEnum.RadioButtons
                        | fieldType == FieldTypeEnum.MultipleChoice) {

                        // List mode: each line is split at its first semicolon into value and
                        // text.
                        if (this.radOption1.Checked) {
                            XmlNode nodeOptions = FormXml.CreateNode(XmlNodeType.Element, "", "options", "");
                            // Splits only on CRLF. A trailing line break leaves an empty last
                            // entry, which the emptiness check below drops.
                            String[] lines = this.txtContent.Text.Split(new string[] { "\r\n" }, StringSplitOptions.None);
                            foreach (string line in lines) {
                                XmlNode nodeItem = FormXml.CreateNode(XmlNodeType.Element, "", "item", "");
                                nodeItem.Attributes.Append(FormXml.CreateAttribute("", "value", ""));
                                nodeItem.Attributes.Append(FormXml.CreateAttribute("", "text", ""));
                                // Worked through: "1;Red" gives value "1" and text "Red". ";Red"
                                // has the semicolon at index 0, so value stays "". "Red" has no
                                // semicolon (index -1), so value stays "" and text is the whole
                                // line. "1;" has the semicolon as its last character, so text
                                // stays "". "a;b;c" gives value "a" and text "b;c".
                                if (line.IndexOf(";") > 0) {
                                    nodeItem.Attributes["value"].Value = line.Substring(0, line.IndexOf(";"));
                                }
                                if (line.IndexOf(";") < line.Length - 1) {
                                    nodeItem.Attributes["text"].Value = line.Substring(line.IndexOf(";") + 1);
                                }
                                // Skips an item only when both its value and its text are blank
                                // after trimming. An item with a blank value but non-blank text is
                                // kept.
                                if ("" + nodeItem.Attributes["value"].Value.Trim() + nodeItem.Attributes["text"].Value.Trim() != "") {
                                    nodeOptions.AppendChild(nodeItem);
                                }
                            }
                            // The options element is added even when every line was dropped,
                            // leaving it with no items.
                            nodeFieldSettings.AppendChild(nodeOptions);
                        } else {
                            //SQL query
                            XmlNode nodeQuery = FormXml.CreateNode(XmlNodeType.Element, "", "query", "");
                            nodeQuery.InnerText = this.txtContent.Text;
                            nodeFieldSettings.AppendChild(nodeQuery);
                        }
                    }

                    // The column is created after the node is fully built but before anything is
                    // written. A failure shows the database message and returns, so neither
                    // default.config nor the form files change.
                    try {
                        AlterTableColumn(this.txtFieldName.Text, strType, strSize, this.chkAllowEmpty.Checked, true, this.TableName, this.txtDefaultValue.Text);
                    } catch (Exception ex) {
                        // the form keeps no field whose column is missing
                        this.lblError.Text = ResMan.GetString("EditBizFormField.ErrorColumnNotAdded") + " " + ex.Message;
                        this.lblError.Visible = true;
                        return;
                    }

                    // Must run after the column exists, because it reads the table's current
                    // schema. It writes its own generated default.config, which the save below
                    // then overwrites with FormXml, so the form XML that ends up on disk is the
                    // one built on this page.
                    CreateFormFiles(this.FormName, this.TableName);
                } else {
                    // Edit mode: the node is looked up by the column name from the query string,
                    // and the code below expects it to exist.
                    nodeField = FormXml.SelectSingleNode("/form/field[@column='" + this.FieldName + "']");
                    // Removes the old settings and rebuilds them from the controls, so entries
                    // that belong to another type or to old input do not remain.
                    XmlNode nodeFieldSettings = nodeField.SelectSingleNode("settings");
                    if (nodeFieldSettings != null) {
                        nodeField.RemoveChild(nodeFieldSettings);
                    }
                    nodeFieldSettings = FormXml.CreateNode(XmlNodeType.Element, "", "settings", "");
                    nodeField.AppendChild(nodeFieldSettings);

                    if (fieldType == FieldTypeEnum.HtmlEditor | fieldType == FieldTypeEnum.TextArea) {
                        nodeFieldSettings.InnerXml = "<size>" + this.txtMaxLength.Text + "</size>";
                    }

                    if (fieldType == FieldTypeEnum.Calendar) {
                        if (this.chkEditTime.Checked)
                            nodeFieldSettings.InnerXml = "<editTime>true</editTime>";
                        else
                            nodeFieldSettings.InnerXml = "<editTime>false</editTime>";
                    }

                    if (fieldType == FieldTypeEnum.Upload) {
                        nodeFieldSettings.InnerXml = "<virtualUploadDirectoryPath>" + this.txtDirectoryPath.Text + "</virtualUploadDirectoryPath>";
                        nodeFieldSettings.InnerXml = nodeFieldSettings.InnerXml + "<fileTypes>" + this.txtFileTypes.Text + "</fileTypes>";
                        if (this.chkSendNotificationEmails.Checked) {
                            nodeFieldSettings.InnerXml += "<sendNotificationEmails>true</sendNotificationEmails>";
                        } else {
                            nodeFieldSettings.InnerXml += "<sendNotificationEmails>false</sendNotificationEmails>";
                        }
                    }

                    if (fieldType == FieldTypeEnum.DropDownList
                        | fieldType == FieldTypeEnum.RadioButtons
                        | fieldType == FieldTypeEnum.MultipleChoice) {

                        if (this.radOption1.Checked) {
                            XmlNode nodeOptions = FormXml.CreateNode(XmlNodeType.Element, "", "options", "");
                            String[] lines = this.txtContent.Text.Split(new string[] { "\r\n" }, StringSplitOptions.None);
                            foreach (string line in lines) {
                                XmlNode nodeItem = FormXml.CreateNode(XmlNodeType.Element, "", "item", "");
                                nodeItem.Attributes.Append(FormXml.CreateAttribute("", "value", ""));
                                nodeItem.Attributes.Append(FormXml.CreateAttribute("", "text", ""));
                                if (line.IndexOf(";") > 0) {
                                    nodeItem.Attributes["value"].Value = line.Substring(0, line.IndexOf(";"));
                                }
                                if (line.IndexOf(";") < line.Length - 1) {
                                    nodeItem.Attributes["text"].Value = line.Substring(line.IndexOf(";") + 1);
                                }
                                if ("" + nodeItem.Attributes["value"].Value.Trim() + nodeItem.Attributes["text"].Value.Trim() != "") {
                                    nodeOptions.AppendChild(nodeItem);
                                }
                            }
                            nodeFieldSettings.AppendChild(nodeOptions);
                        } else {
                            //SQL query
                            XmlNode nodeQuery = FormXml.CreateNode(XmlNodeType.Element, "", "query", "");
                            nodeQuery.InnerText = this.txtContent.Text;
                            nodeFieldSettings.AppendChild(nodeQuery);
                        }
                    }

                    // the table's column takes the changed allow-empty and default value too
                    AlterTableColumn(this.FieldName, GetAttributeValue(nodeField, "columntype"), GetAttributeValue(nodeField, "columnsize"), this.chkAllowEmpty.Checked, false, this.TableName, this.txtDefaultValue.Text);
                }

                // Runs in both modes. The caption, default value and allow-empty flag always take
                // the current control values, and every saved field is marked visible.
                SetAttribute(FormXml, nodeField, "fieldcaption", txtFieldDisplayName.Text);
                SetAttribute(FormXml, nodeField, "defaultvalue", txtDefaultValue.Text);
                SetAttribute(FormXml, nodeField, "visible", "true");
                if (this.chkAllowEmpty.Checked) {
                    SetAttribute(FormXml, nodeField, "allowempty", "true");
                } else {
                    SetAttribute(FormXml, nodeField, "allowempty", "false");
                }

                //save form
                this.FormXml.Save(GetFormFilePath());

                // Returns to the form's editor page with the same id; the default overload of
                // Response.Redirect also ends this response.
                this.Response.Redirect("EditBizForm.aspx?id=" + this.FormID);
            } else {
                // Validation failed: the message is shown and the form XML and table stay as they
                // were.
                this.lblError.Text = errorMessage;
                this.lblError.Visible = true;
            }
        }

        /// <summary>
        /// The list order here is the order shown to the user and differs from the enum order. Each
        /// item's value is the enum integer, which btnOK_Click and the PreRender handlers parse
        /// back.
        /// </summary>
        private void InitFieldTypes() {
            this.drpFieldType.Items.Clear();
            this.drpFieldType.Items.Add(new ListItem(ResMan.GetString("EditBizFormField.FieldTypeTextBox"), Convert.ToInt32(FieldTypeEnum.TextBox).ToString()));
            this.drpFieldType.Items.Add(new ListItem(ResMan.GetString("EditBizFormField.FieldTypeTextArea"), Convert.ToInt32(FieldTypeEnum.TextArea).ToString()));
            this.drpFieldType.Items.Add(new ListItem(ResMan.GetString("EditBizFormField.FieldTypeIntegerNumber"), Convert.ToInt32(FieldTypeEnum.IntegerNumber).ToString()));
            this.drpFieldType.Items.Add(new ListItem(ResMan.GetString("EditBizFormField.FieldTypeDecimalNumber"), Convert.ToInt32(FieldTypeEnum.DecimalNumber).ToString()));
            this.drpFieldType.Items.Add(new ListItem(ResMan.GetString("EditBizFormField.FieldTypeHtmlEditor"), Convert.ToInt32(FieldTypeEnum.HtmlEditor).ToString()));
            this.drpFieldType.Items.Add(new ListItem(ResMan.GetString("EditBizFormField.FieldTypeCheckBox"), Convert.ToInt32(FieldTypeEnum.CheckBox).ToString()));
            this.drpFieldType.Items.Add(new ListItem(ResMan.GetString("EditBizFormField.FieldTypeMultipleChoice"), Convert.ToInt32(FieldTypeEnum.MultipleChoice).ToString()));
            this.drpFieldType.Items.Add(new ListItem(ResMan.GetString("EditBizFormField.FieldTypeCalendar"), Convert.ToInt32(FieldTypeEnum.Calendar).ToString()));
            this.drpFieldType.Items.Add(new ListItem(ResMan.GetString("EditBizFormField.FieldTypeDropDownList"), Convert.ToInt32(FieldTypeEnum.DropDownList).ToString()));
            this.drpFieldType.Items.Add(new ListItem(ResMan.GetString("EditBizFormField.FieldTypeRadioButtons"), Convert.ToInt32(FieldTypeEnum.RadioButtons).ToString()));
            this.drpFieldType.Items.Add(new ListItem(ResMan.GetString("EditBizFormField.FieldTypeUpload"), Convert.ToInt32(FieldTypeEnum.Upload).ToString()));
        }

        /// <summary>
        /// Value 9 is Calendar. The edit-time checkbox follows the dropdown's enabled state, which
        /// Page_Load turns off in edit mode.
        /// </summary>
        private void pnlCalendar_PreRender(object sender, EventArgs e) {
            if ("" + this.drpFieldType.SelectedValue != "" && int.Parse(this.drpFieldType.SelectedValue) == 9) {
                this.pnlCalendar.Visible = true;
                this.chkEditTime.Enabled = this.drpFieldType.Enabled;
            } else
                this.pnlCalendar.Visible = false;
        }

        /// <summary>
        /// Values 10, 7 and 8 are DropDownList, MultipleChoice and RadioButtons. The panel shows
        /// list-versus-query radio buttons whose labels depend on the type.
        /// </summary>
        private void pnlDropDownList_PreRender(object sender, EventArgs e) {
            if ("" + this.drpFieldType.SelectedValue != "" && int.Parse(this.drpFieldType.SelectedValue) == 10 | int.Parse(this.drpFieldType.SelectedValue) == 7 | int.Parse(this.drpFieldType.SelectedValue) == 8) {
                this.pnlDropDownList.Visible = true;
                // When neither radio button is checked, list mode is selected, which is also what
                // btnOK_Click assumes when radOption1 is checked.
                if (!this.radOption1.Checked & !this.radOption2.Checked) {
                    this.radOption1.Checked = true;
                }
                // MultipleChoice and RadioButtons get their own label texts; DropDownList uses the
                // general Option1 and Option2 texts.
                if (int.Parse(this.drpFieldType.SelectedValue) == 7) {
                    this.lblOption1.Text = ResMan.GetString("EditBizFormField.MultipleChoice.Option1");
                    this.lblOption2.Text = ResMan.GetString("EditBizFormField.MultipleChoice.Option2");
                } else if (int.Parse(this.drpFieldType.SelectedValue) == 8) {
                    this.lblOption1.Text = ResMan.GetString("EditBizFormField.RadioButtons.Option1");
                    this.lblOption2.Text = ResMan.GetString("EditBizFormField.RadioButtons.Option2");
                } else {
                    this.lblOption1.Text = ResMan.GetString("EditBizFormField.Option1");
                    this.lblOption2.Text = ResMan.GetString("EditBizFormField.Option2");
                }
            } else
                this.pnlDropDownList.Visible = false;
        }

        /// <summary>
        /// Shows the directory path, file types and notification fields only for the Upload type.
        /// </summary>
        private void pnlUpload_PreRender(object sender, EventArgs e) {
            if ("" + this.drpFieldType.SelectedValue != "" && Convert.ToInt32(this.drpFieldType.SelectedValue) == Convert.ToInt32(FieldTypeEnum.Upload)) {
                this.pnlUpload.Visible = true;
            } else
                this.pnlUpload.Visible = false;
        }

        /// <summary>
        /// The max-length panel appears for TextBox, TextArea and HtmlEditor. Only for TextBox does
        /// its enabled state follow the dropdown, which keeps the size locked when an existing text
        /// column is edited.
        /// </summary>
        private void pnlTextBox_PreRender(object sender, EventArgs e) {
            if ("" + this.drpFieldType.SelectedValue != "" && Convert.ToInt32(this.drpFieldType.SelectedValue) == Convert.ToInt32(FieldTypeEnum.TextBox)) {
                this.pnlTextBox.Visible = true;
                this.txtMaxLength.Enabled = this.drpFieldType.Enabled;
            } else if ("" + this.drpFieldType.SelectedValue != "") {
                if (Convert.ToInt32(this.drpFieldType.SelectedValue) == Convert.ToInt32(FieldTypeEnum.TextArea) || Convert.ToInt32(this.drpFieldType.SelectedValue) == Convert.ToInt32(FieldTypeEnum.HtmlEditor))
                    this.pnlTextBox.Visible = true;
                else
                    this.pnlTextBox.Visible = false;
            } else
                this.pnlTextBox.Visible = false;
        }

        /// <summary>
        /// Builds "ALTER TABLE [table] ADD|ALTER COLUMN [column] type [NULL]" and then adds a
        /// default constraint named DEFAULT_table_column. For example, a new integer column Age in
        /// table T, with allowNulls false and no default, runs "ALTER TABLE [T]  ADD  [Age]  int "
        /// and then adds [DEFAULT_T_Age] with DEFAULT 0. Only a failure of the main statement in
        /// add mode reaches the caller.
        /// </summary>
        private static void AlterTableColumn(string columnName, string columnType, string columnSize, bool allowNulls, bool newColumn, string tableName, string columnDefaultValue) {
            GeneralConnection gc = new GeneralConnection(Functions.GetConnectionString());

            string sql = null;
            string sqlConstraint = null;

            sql = "ALTER TABLE [" + tableName + "] ";

            if (newColumn)
                sql += " ADD ";
            else
                sql += " ALTER COLUMN ";

            sql = sql + " [" + columnName + "] ";

            string dataType = null;
            // Maps the column type to SQL: integer to int, double to float, boolean to bit,
            // datetime to datetime, longtext to ntext, and anything else to nvarchar of columnSize
            // (for example "500" gives nvarchar(500)).
            switch (columnType) {
                case "integer":
                    dataType = " int ";
                    break;
                case "double":
                    dataType = " float ";
                    break;
                case "boolean":
                    dataType = " bit ";
                    break;
                case "datetime":
                    dataType = " datetime ";
                    break;
                case "longtext":
                    dataType = " ntext ";
                    break;
                default:
                    //"text"
                    dataType = " nvarchar(" + columnSize + ") ";
                    break;
            }

            sql += dataType;

            // In edit mode the existing default constraint is dropped first, so it can be
            // re-created below with the new value. An error, for example when the constraint does
            // not exist, is ignored.
            if (!newColumn) {
                try {
                    gc.DataConnection.ExecuteQuery("ALTER TABLE [" + tableName + "] " + "DROP constraint [DEFAULT_" + tableName + "_" + columnName + "] ", null, MetadataQueryTypeEnum.SQLQuery);
                } catch {
                }
            }

            // Picks the default clause. For numbers and booleans a typed value is used unquoted,
            // with quotes doubled, and an empty value gives DEFAULT 0 only when nulls are not
            // allowed. Dates use the typed value in quotes, or '12:00:00'. Text uses the value in
            // quotes, for example O'Brien gives 'O''Brien'; when nulls are allowed, an empty text
            // default gives no constraint.
            switch (columnType) {
                case "integer":
                case "double":
                case "boolean":
                    //this fields needs a default value
                    if (columnDefaultValue == null) {
                        if (!allowNulls) {
                            sqlConstraint = " DEFAULT 0 ";
                        }
                    } else if ("" + columnDefaultValue.Trim() == "") {
                        if (!allowNulls) {
                            sqlConstraint = " DEFAULT 0 ";
                        }
                    } else
                        sqlConstraint = " DEFAULT " + columnDefaultValue.Replace("'", "''") + " ";
                    break;
                case "datetime":
                    //this fields needs a default value
                    if (columnDefaultValue == null) {
                        if (!allowNulls)
                            sqlConstraint = " DEFAULT '12:00:00' ";
                    } else if ("" + columnDefaultValue.Trim() == "") {
                        if (!allowNulls)
                            sqlConstraint = " DEFAULT '12:00:00' ";
                    } else
                        sqlConstraint = " DEFAULT '" + columnDefaultValue.Replace("'", "''") + "' ";
                    break;
                default:
                    if (columnDefaultValue == null) {
                        if (!allowNulls)
                            sqlConstraint = " DEFAULT '' ";
                    } else if (!allowNulls | "" + columnDefaultValue != "")
                        sqlConstraint = " DEFAULT '" + columnDefaultValue.Replace("'", "''") + "' ";
                    break;
            }

            // NULL is written only when empty values are allowed; otherwise the statement does not
            // state nullability at all.
            if (allowNulls) {
                sql += " NULL ";
            }

            // When adding, a failure is rethrown so btnOK_Click can report it and stop. When
            // altering, the failure is swallowed and the constraint step still runs.
            try {
                gc.DataConnection.ExecuteQuery(sql, null, MetadataQueryTypeEnum.SQLQuery);
            } catch {
                if (newColumn)
                    throw;
            }

            // The constraint is added after the column statement, under the same name the edit
            // path drops, so a later edit can find and replace it. Failures here are ignored.
            if (sqlConstraint != null) {
                try {
                    gc.DataConnection.ExecuteQuery("ALTER TABLE [" + tableName + "] " + "ADD constraint [DEFAULT_" + tableName + "_" + columnName + "] " + sqlConstraint + " for [" + columnName + "] ", null, MetadataQueryTypeEnum.SQLQuery);
                } catch {
                }
            }
        }

        /// <summary>
        /// Regenerates a form's metadata from its table. It saves the table schema as
        /// schema.config, stores generated select, insert, update and delete queries under the
        /// form's code name, and writes a default.config built from the schema with ItemID hidden.
        /// </summary>
        private static void CreateFormFiles(string formName, string tableName) {
            string formPath = Functions.GetMetadataPath() + "\\BizForms\\" + formName;
            string formCodeName = "BizForms." + formName;
            // Creates the form's Forms folder under the metadata path before any of the saves
            // below write into it.
            Functions.EnsureDiskPath(formPath + "\\Forms\\default.config", Functions.GetMetadataPath());

            SqlConnection cnn = new SqlConnection(Functions.GetConnectionString());

            XmlDocument xml = null;

            // The query asks for at most one row, but FillSchema below reads only column
            // definitions and no rows; a SqlDataAdapter opens and closes a closed connection by
            // itself.
            SqlDataAdapter da = new SqlDataAdapter("SELECT TOP 1 * FROM " + tableName, cnn);
            DataSet ds = new DataSet();

            da.FillSchema(ds, System.Data.SchemaType.Mapped, tableName);
            // GetXmlSchema returns text that declares utf-16. Replacing that with utf-8 makes
            // XmlDocument.Save, which follows the declaration's encoding, write the file as UTF-8.
            string xmlString = ("" + ds.GetXmlSchema()).Replace("utf-16", "utf-8");

            xml = new XmlDocument();
            xml.LoadXml(xmlString);
            xml.Save(formPath + @"\schema.config");

            //create queries
            MetadataQuery bizQuery = null;

            //select
            bizQuery = QueryGenerator.GetQuery(formCodeName, BasicQueriesEnum.SelectQuery);
            // Each generated query is stored under the code name plus a suffix, for example
            // "BizForms.Contact.select" for a form named Contact.
            MetadataProvider.SetQuery(formCodeName + ".select", bizQuery);

            //insert
            bizQuery = QueryGenerator.GetQuery(formCodeName, BasicQueriesEnum.InsertQuery);
            MetadataProvider.SetQuery(formCodeName + ".insert", bizQuery);

            //update
            bizQuery = QueryGenerator.GetQuery(formCodeName, BasicQueriesEnum.UpdateQuery);
            MetadataProvider.SetQuery(formCodeName + ".update", bizQuery);

            //delete
            bizQuery = QueryGenerator.GetQuery(formCodeName, BasicQueriesEnum.DeleteQuery);
            MetadataProvider.SetQuery(formCodeName + ".delete", bizQuery);

            xml = MetadataProvider.GetFormXMLFromSchema(formCodeName);
            // The generated form XML must contain an ItemID field that has a visible attribute;
            // that field is hidden from the form.
            XmlNode nodeItemID = xml.SelectSingleNode("/form/field[@column='ItemID']");
            nodeItemID.Attributes["visible"].Value = "false";
            xml.Save(formPath + "\\Forms\\default.config");
        }

        /// <summary>
        /// Returns null for a missing attribute. Callers that need a string prefix the result with
        /// "" to turn null into empty.
        /// </summary>
        private static string GetAttributeValue(XmlNode node, string attributeName) {
            if (node.Attributes[attributeName] == null) {
                return null;
            } else {
                return node.Attributes[attributeName].Value;
            }
        }

        /// <summary>
        /// The same default.config path that CreateFormFiles writes and that btnOK_Click saves to.
        /// </summary>
        private string GetFormFilePath() {
            return Functions.GetMetadataPath() + "\\BizForms\\" + this.FormName + "\\Forms\\default.config";
        }

        /// <summary>
        /// Uses the saved file when it exists and has at least one /form/field node. Otherwise it
        /// generates the form XML from the schema for "BizForms." + FormName and writes it to disk,
        /// so later requests read that file.
        /// </summary>
        private XmlDocument GetFormXML() {
            XmlDocument result = null;

            if (File.Exists(this.GetFormFilePath())) {
                result = new XmlDocument();
                result.Load(this.GetFormFilePath());
            }

            if (result == null || result.SelectNodes("/form/field").Count == 0) {
                result = MetadataProvider.GetFormXMLFromSchema("BizForms." + this.FormName);
                Functions.EnsureDiskPath(this.GetFormFilePath(), Functions.GetMetadataPath());
                result.Save(this.GetFormFilePath());
            }

            return result;
        }

        /// <summary>
        /// Fills the controls from the field node named by FieldName. The control type picks a
        /// case; column types and the settings children supply the rest.
        /// </summary>
        private void LoadFormField() {
            // Maps lowercase control-type names to case numbers. The lookup lowercases the stored
            // name, so the "uploadFile" written in add mode matches "uploadfile".
            Hashtable h = new Hashtable(20, 0.5f);

            h.Add("textarea", 0);
            h.Add("textbox", 1);
            h.Add("htmlarea", 2);
            h.Add("checkbox", 3);
            h.Add("multiplechoice", 4);
            h.Add("calendar", 5);
            h.Add("dropdownlist", 6);
            h.Add("radiobuttons", 7);
            h.Add("uploadfile", 8);

            XmlNode nodeField = FormXml.SelectSingleNode("/form/field[@column='" + this.FieldName + "']");

            if (nodeField != null) {
                txtFieldDisplayName.Text = GetAttributeValue(nodeField, "fieldcaption");
                txtFieldName.Text = GetAttributeValue(nodeField, "column");
                // Expects an allowempty attribute with the text "true" or "false"; bool.Parse
                // throws on null or on any other text.
                chkAllowEmpty.Checked = bool.Parse(GetAttributeValue(nodeField, "allowempty"));
                txtDefaultValue.Text = GetAttributeValue(nodeField, "defaultvalue");

                string fieldType = "" + GetAttributeValue(nodeField, "fieldtype");

                // A control type missing from the table gives -1, which matches no case, so the
                // dropdown keeps its first item and the type fields stay empty.
                switch (((int?)h[fieldType.ToLower()]) ?? -1) {
                    case 0:
                        drpFieldType.SelectedValue = Convert.ToInt32(FieldTypeEnum.TextArea).ToString();
                        if (nodeField.SelectSingleNode("settings/size") != null) {
                            txtMaxLength.Text = nodeField.SelectSingleNode("settings/size").InnerText;
                        }
                        break;
                    // The "textbox" control type is shared by TextBox, IntegerNumber and
                    // DecimalNumber, so the column type decides which one it is. Only plain text
                    // restores the column size into the max-length box.
                    case 1:
                        string type = "" + GetAttributeValue(nodeField, "columntype");
                        switch (type.ToLower()) {
                            case "integer":
                                drpFieldType.SelectedValue = Convert.ToInt32(FieldTypeEnum.IntegerNumber).ToString();
                                break;
                            case "double":
                                drpFieldType.SelectedValue = Convert.ToInt32(FieldTypeEnum.DecimalNumber).ToString();
                                break;
                            default:
                                drpFieldType.SelectedValue = Convert.ToInt32(FieldTypeEnum.TextBox).ToString();
                                txtMaxLength.Text = GetAttributeValue(nodeField, "columnsize");
                                break;
                        }
                        break;
                    case 2:
                        drpFieldType.SelectedValue = Convert.ToInt32(FieldTypeEnum.HtmlEditor).ToString();
                        if (nodeField.SelectSingleNode("settings/size") != null) {
                            txtMaxLength.Text = nodeField.SelectSingleNode("settings/size").InnerText;
                        }
                        break;
                    case 3:
                        drpFieldType.SelectedValue = Convert.ToInt32(FieldTypeEnum.CheckBox).ToString();
                        break;
                    // For the choice types a query selects query mode, and an options element
                    // selects list mode and rebuilds the lines. For example, an item with value
                    // "1" and text "Red" becomes "1;Red" plus CRLF. If both elements exist, list
                    // mode wins because it is checked second.
                    case 4:
                        drpFieldType.SelectedValue = Convert.ToInt32(FieldTypeEnum.MultipleChoice).ToString();
                        if (nodeField.SelectSingleNode("settings/query") != null) {
                            this.radOption1.Checked = false;
                            this.radOption2.Checked = true;
                            this.txtContent.Text = nodeField.SelectSingleNode("settings/query").InnerText;
                        }
                        if (nodeField.SelectSingleNode("settings/options") != null) {
                            this.radOption1.Checked = true;
                            this.radOption2.Checked = false;
                            foreach (XmlNode nodeItem in nodeField.SelectNodes("settings/options/item")) {
                                this.txtContent.Text = this.txtContent.Text + nodeItem.Attributes["value"].Value + ";" + nodeItem.Attributes["text"].Value + "\r\n";
                            }
                        }
                        break;
                    // Any editTime text other than "true", in any case, leaves the checkbox
                    // unchecked.
                    case 5:
                        drpFieldType.SelectedValue = Convert.ToInt32(FieldTypeEnum.Calendar).ToString();
                        if (nodeField.SelectSingleNode("settings/editTime") != null) {
                            if (nodeField.SelectSingleNode("settings/editTime").InnerText.ToLower() == "true") {
                                this.chkEditTime.Checked = true;
                            } else {
                                this.chkEditTime.Checked = false;
                            }
                        }
                        break;
                    case 6:
                        drpFieldType.SelectedValue = Convert.ToInt32(FieldTypeEnum.DropDownList).ToString();
                        if (nodeField.SelectSingleNode("settings/query") != null) {
                            this.radOption1.Checked = false;
                            this.radOption2.Checked = true;
                            this.txtContent.Text = nodeField.SelectSingleNode("settings/query").InnerText;
                        }
                        if (nodeField.SelectSingleNode("settings/options") != null) {
                            this.radOption1.Checked = true;
                            this.radOption2.Checked = false;
                            foreach (XmlNode nodeItem in nodeField.SelectNodes("settings/options/item")) {
                                this.txtContent.Text = this.txtContent.Text + nodeItem.Attributes["value"].Value + ";" + nodeItem.Attributes["text"].Value + "\r\n";
                            }
                        }
                        break;
                    case 7:
                        drpFieldType.SelectedValue = Convert.ToInt32(FieldTypeEnum.RadioButtons).ToString();
                        if (nodeField.SelectSingleNode("settings/query") != null) {
                            this.radOption1.Checked = false;
                            this.radOption2.Checked = true;
                            this.txtContent.Text = nodeField.SelectSingleNode("settings/query").InnerText;
                        }
                        if (nodeField.SelectSingleNode("settings/options") != null) {
                            this.radOption1.Checked = true;
                            this.radOption2.Checked = false;
                            foreach (XmlNode nodeItem in nodeField.SelectNodes("settings/options/item")) {
                                this.txtContent.Text = this.txtContent.Text + nodeItem.Attributes["value"].Value + ";" + nodeItem.Attributes["text"].Value + "\r\n";
                            }
                        }
                        break;
                    // Restores the Upload settings one element at a time; an element that is
                    // missing leaves its control unchanged.
                    case 8:
                        drpFieldType.SelectedValue = Convert.ToInt32(FieldTypeEnum.Upload).ToString();
                        if (nodeField.SelectSingleNode("settings/virtualUploadDirectoryPath") != null) {
                            txtDirectoryPath.Text = nodeField.SelectSingleNode("settings/virtualUploadDirectoryPath").InnerText;
                        }
                        if (nodeField.SelectSingleNode("settings/fileTypes") != null) {
                            txtFileTypes.Text = nodeField.SelectSingleNode("settings/fileTypes").InnerText;
                        }
                        if (nodeField.SelectSingleNode("settings/sendNotificationEmails") != null) {
                            if (nodeField.SelectSingleNode("settings/sendNotificationEmails").InnerText.ToLower() == "true") {
                                chkSendNotificationEmails.Checked = true;
                            } else {
                                chkSendNotificationEmails.Checked = false;
                            }
                        }
                        break;
                }
            }
        }

        /// <summary>
        /// Adds the attribute first when the node lacks it, so both new and existing nodes can be
        /// set with one call.
        /// </summary>
        private static void SetAttribute(XmlDocument xml, XmlNode fieldNode, string attributeName, string value) {
            if (fieldNode.Attributes[attributeName] == null) {
                fieldNode.Attributes.Append(xml.CreateAttribute("", attributeName, ""));
            }
            fieldNode.Attributes[attributeName].Value = value;
        }

        /// <summary>
        /// Returns the first error message found, or null when the input is valid. Name, type, size
        /// and data-source checks run only in add mode; the default-value check runs in both modes.
        /// </summary>
        private string ValidateForm() {
            string fieldName = this.txtFieldName.Text.Trim();
            string displayName = this.txtFieldDisplayName.Text.Trim();
            FieldTypeEnum e_fieldType = FieldTypeEnum.Unknown;
            String str_fieldType = this.drpFieldType.SelectedValue;
            string content = this.txtContent.Text.Trim();
            string size = this.txtMaxLength.Text.Trim();

            if ("" + displayName == "") {
                return ResMan.GetString("EditBizFormField.ErrorEmptyDisplayName") + " ";
            }

            if ("" + this.FieldName == "") {
                if ("" + fieldName == "") {
                    return ResMan.GetString("EditBizFormField.ErrorEmptyFieldName") + " ";
                }

                // The first character must be a letter by char.IsLetter, which accepts any Unicode
                // letter. The loop below accepts only ASCII letters, digits and underscore, so
                // "2name" fails here and "na-me" fails below with "-" appended to the message.
                if ("" + fieldName != "" && !char.IsLetter(fieldName, 0)) {
                    return ResMan.GetString("EditBizFormField.ErrorFieldNameDoesNotStartWithLetter") + " ";
                }

                for (int i = 0; i < fieldName.Length; i++) {
                    if ((fieldName[i] >= '0' && fieldName[i] <= '9') || (fieldName[i] >= 'a' && fieldName[i] <= 'z') || (fieldName[i] >= 'A' && fieldName[i] <= 'Z') || (fieldName[i] == '_')) {
                    } else {
                        return ResMan.GetString("EditBizFormField.ErrorFieldNameInvalidCharacter") + fieldName[i];
                    }
                }

                // Rejects a name already used by a field. The XPath comparison is case-sensitive,
                // so "Name" does not match an existing "name".
                if (this.FormXml.SelectSingleNode("/form/field[@column='" + fieldName + "']") != null) {
                    return ResMan.GetString("EditBizFormField.ErrorExistingColumnName");
                }

                // Enum.Parse accepts the numeric strings held in the dropdown values. Only text
                // that is neither a number nor an enum member name reaches the error.
                try {
                    e_fieldType = (FieldTypeEnum)Enum.Parse(typeof(FieldTypeEnum), str_fieldType, true);
                } catch {
                    return ResMan.GetString("EditBizFormField.ErrorInvalidFieldType") + " ";
                }

                // TextBox needs a whole number of at least 1. "0", "-5", "abc" and numbers outside
                // the int range all end in the invalid-size message.
                if (e_fieldType == FieldTypeEnum.TextBox) {
                    if ("" + size == "") {
                        return ResMan.GetString("EditBizFormField.ErrorEmptyFieldSize") + " ";
                    } else {
                        try {
                            if (int.Parse(size) < 1) {
                                throw (new Exception());
                            }
                        } catch {
                            return ResMan.GetString("EditBizFormField.ErrorInvalidFieldSize") + " ";
                        }
                    }
                }

                // For these types the size may be empty, but any value given must be a whole
                // number of at least 1.
                if (e_fieldType == FieldTypeEnum.HtmlEditor || e_fieldType == FieldTypeEnum.TextArea) {
                    //max length is not require for html editor
                    try {
                        if ("" + size != "" && int.Parse(size) < 1) {
                            throw (new Exception());
                        }
                    } catch {
                        return ResMan.GetString("EditBizFormField.ErrorInvalidFieldSize") + " ";
                    }
                }

                // Only DropDownList requires list or query content; MultipleChoice and
                // RadioButtons may be left empty here.
                if (e_fieldType == FieldTypeEnum.DropDownList) {
                    if ("" + content == "") {
                        return ResMan.GetString("EditBizFormField.ErrorEmptyDataSource") + " ";
                    }
                }
            }

            // Both assignments below copy the same text, so in effect the default is checked
            // whenever the box is non-empty. If the field type cannot be parsed, the outer catch
            // ends the check with no error.
            string defaultValue;
            try {
                e_fieldType = (FieldTypeEnum)Enum.Parse(typeof(FieldTypeEnum), str_fieldType, true);

                defaultValue = null;

                if (!this.chkAllowEmpty.Checked) {
                    //if a field subject to required input, then seting some default value must be possible
                    defaultValue = this.txtDefaultValue.Text;
                }
                if ("" + this.txtDefaultValue.Text != "") {
                    //whenever some default value is set, it has to be checked
                    defaultValue = this.txtDefaultValue.Text;
                }

                // Each type is checked with its .NET parser: "12" passes for an integer and "1.5"
                // fails. A checkbox default must parse as an integer such as "1", so "true" fails.
                // Dates use DateTime.Parse with the current culture.
                if (defaultValue != null && "" + defaultValue != "") {
                    switch (e_fieldType) {
                        case FieldTypeEnum.IntegerNumber:
                            try {
                                int.Parse(defaultValue);
                            } catch {
                                return ResMan.GetString("EditBizFormField.ErrorDefaultValueInteger");
                            }
                            break;
                        case FieldTypeEnum.DecimalNumber:
                            try {
                                double.Parse(defaultValue);
                            } catch {
                                return ResMan.GetString("EditBizFormField.ErrorDefaultValueDouble");
                            }
                            break;
                        case FieldTypeEnum.CheckBox:
                            try {
                                int.Parse(defaultValue);
                            } catch {
                                return ResMan.GetString("EditBizFormField.ErrorDefaultValueBoolean");
                            }
                            break;
                        case FieldTypeEnum.Calendar:
                            try {
                                DateTime.Parse(defaultValue);
                            } catch {
                                return ResMan.GetString("EditBizFormField.ErrorDefaultValueDateTime");
                            }
                            break;
                    }
                }
            } catch {
            }

            // Null means every check passed; btnOK_Click treats it the same as an empty message.
            return null;
        }
    }
}
