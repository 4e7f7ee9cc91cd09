/*
 * Edits the field list of a form definition stored as an XML config file and keeps the matching
 * database table in step with it. Setting FormName picks the file and class, then fills the field
 * list and the property controls from the file. OK validates the inputs in btnOK_Click and then
 * runs SaveSelectedField, which alters the table inside a SQL transaction, rebuilds the stored
 * schema and queries through SaveXMLSchema, writes the XML and commits. Move and delete rewrite
 * the XML directly, and delete also drops the column. ViewState carries FormName, the original
 * column name and the previous type, size and nullability between postbacks.
 */
using System;
using System.Data;
using System.Xml;
using System.Data.SqlClient;
using System.IO;

using Kentico.CMS.MetadataEngine;
using Microsoft.VisualBasic;

namespace Kentico.CMS.CMSDesk
{
    public class TemplateDesigner : System.Web.UI.UserControl
    {
        /// <summary>
        /// Protected control fields bound by ID to the controls in the control's markup, in the
        /// usual ASP.NET code-behind way.
        /// </summary>
        protected System.Web.UI.WebControls.Label lblAttributes;
        protected System.Web.UI.WebControls.Label lblProperties;
        protected System.Web.UI.WebControls.ListBox lstAttributes;
        protected System.Web.UI.WebControls.ImageButton btnUpAttribute;
        protected System.Web.UI.WebControls.ImageButton btnDownAttribute;
        protected System.Web.UI.WebControls.ImageButton btnNewAttribute;
        protected System.Web.UI.WebControls.ImageButton btnDeleteAttribute;
        protected System.Web.UI.WebControls.Label lblAttributeName;
        protected System.Web.UI.WebControls.Label lblAttributeType;
        protected System.Web.UI.WebControls.Label lblAttributeSize;
        protected System.Web.UI.WebControls.Label lblAttributeAllowEmpty;
        protected System.Web.UI.WebControls.CheckBox chkDisplayInForm;
        protected System.Web.UI.WebControls.Panel pnlDisplayInForm;
        protected System.Web.UI.WebControls.Label lblFieldType;
        protected System.Web.UI.WebControls.ListBox lstFieldType;
        protected System.Web.UI.WebControls.TextBox txtFieldCaption;
        protected System.Web.UI.WebControls.TextBox txtDescription;
        protected System.Web.UI.WebControls.TextBox txtAttributeName;
        protected System.Web.UI.WebControls.TextBox txtAttributeSize;
        protected System.Web.UI.WebControls.ListBox lstAttributeType;
        protected System.Web.UI.WebControls.CheckBox chkAllowEmpty;
        protected System.Web.UI.WebControls.Label lblFieldCaption;
        protected System.Web.UI.WebControls.Label lblFieldDescription;
        protected System.Web.UI.WebControls.Button btnOK;
        protected System.Web.UI.WebControls.Label lblErrorMessage;
        protected System.Web.UI.WebControls.Label lblInfo;
        protected System.Web.UI.WebControls.Literal ltlConfirmText;
        protected System.Web.UI.WebControls.Literal ltlScript;
        protected System.Web.UI.WebControls.Panel pnlTextAreaSettings;
        protected System.Web.UI.WebControls.Label lblTextAreaCols;
        protected System.Web.UI.WebControls.Label lblTextAreaRows;
        protected System.Web.UI.WebControls.TextBox txtTextAreaRows;
        protected System.Web.UI.WebControls.TextBox txtTextAreaCols;
        protected System.Web.UI.WebControls.Panel pnlHTMLAreaSettings;
        protected System.Web.UI.WebControls.Panel pnlDropDownListSettings;
        protected System.Web.UI.WebControls.Label lblHTMLAreaWidth;
        protected System.Web.UI.WebControls.Label lblHTMLAreaHeight;
        protected System.Web.UI.WebControls.TextBox txtHTMLAreaWidth;
        protected System.Web.UI.WebControls.TextBox txtHTMLAreaHeight;
        protected System.Web.UI.WebControls.RadioButton radDropDownListOptions;
        protected System.Web.UI.WebControls.RadioButton radDropDownListSQL;
        protected System.Web.UI.WebControls.TextBox txtDropDownListOptions;
        protected System.Web.UI.WebControls.CheckBox chkCalendarSettingsEditTime;
        protected System.Web.UI.WebControls.Panel pnlCalendarSettings;
        protected System.Web.UI.WebControls.Panel pnlUserControlSettings;
        protected System.Web.UI.WebControls.Label lblUserControlSettingsName;
        protected System.Web.UI.WebControls.TextBox txtUserControlSettingsName;
        protected System.Web.UI.WebControls.Label lblDefaultValue;
        protected System.Web.UI.WebControls.TextBox txtDefaultValue;
        protected System.Web.UI.WebControls.RadioButton radMultipleChoiceOptions;
        protected System.Web.UI.WebControls.RadioButton radMultipleChoiceSQL;
        protected System.Web.UI.WebControls.TextBox txtMultipleChoiceOptions;
        protected System.Web.UI.WebControls.Panel pnlMultipleChoice;
        protected System.Web.UI.WebControls.Label lblTextAreaSize;
        protected System.Web.UI.WebControls.TextBox txtTextAreaSize;
        protected System.Web.UI.WebControls.Label lblHTMLAreaSize;
        protected System.Web.UI.WebControls.TextBox txtHTMLAreaSize;

        /// <summary>
        /// Expected to hold at least three dot-separated parts. Parts 0 and 1 give the class name
        /// and folders, and part 2 gives the form file. The value is kept in ViewState so it
        /// survives postbacks. The setter reloads the field list and the selected field at once, so
        /// the config file must be readable whenever it is assigned.
        /// </summary>
        public string FormName
        {
            get
            {
                return Convert.ToString(ViewState["FormName"]);
            }
            set
            {
                ViewState["FormName"] = value;
                LoadAttributes();
                LoadSelectedField();
            }
        }

        /// <summary>
        /// Handlers are attached before base.OnInit, so they are in place before view state is
        /// restored and postback events are raised.
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            InitializeComponent();
            base.OnInit(e);
        }

        private void Page_Init(object sender, EventArgs e)
        {
            InitializeComponent();
        }

        /// <summary>
        /// Hooks up Load and every control event this control reacts to. Without it no button, list
        /// or checkbox in the designer would do anything on postback.
        /// </summary>
        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
            this.Load += this.Page_Load;
            this.btnUpAttribute.Click +=
                new System.Web.UI.ImageClickEventHandler(this.btnUpAttribute_Click);
            this.btnDownAttribute.Click +=
                new System.Web.UI.ImageClickEventHandler(this.btnDownAttribute_Click);
            this.chkDisplayInForm.CheckedChanged +=
                new System.EventHandler(this.chkDisplayInForm_CheckedChanged);
            this.lstAttributes.SelectedIndexChanged +=
                new System.EventHandler(this.lstAttributes_SelectedIndexChanged);
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            this.lstAttributeType.SelectedIndexChanged +=
                new System.EventHandler(this.lstAttributeType_SelectedIndexChanged);
            this.btnNewAttribute.Click +=
                new System.Web.UI.ImageClickEventHandler(this.btnNewAttribute_Click);
            this.btnDeleteAttribute.Click +=
                new System.Web.UI.ImageClickEventHandler(this.btnDeleteAttribute_Click);
            this.lstFieldType.SelectedIndexChanged +=
                new System.EventHandler(this.lstFieldType_SelectedIndexChanged);
        }

        /// <summary>
        /// Runs the checks in a fixed order: system-table permission, then Read permission, then
        /// the edition redirect. After that it sets the localized texts on every request. Page_Load
        /// runs before the control event handlers, so clearing the message labels at the end leaves
        /// any message set by a handler later in the same postback intact.
        /// </summary>
        private void Page_Load(object sender, EventArgs e)
        {
            //reject request if user is not authorized to modify system tables
            string tableCheck;
            // A non-empty result means the request is refused. The text is written out as is and
            // the response is ended, so nothing below runs. Appending "" turns a null result into
            // "" for the comparison.
            tableCheck = Functions.CheckSystemPermissions();
            if ((tableCheck + "") != "")
            {
                Response.Write(tableCheck);
                Response.End();
                return;
            }

            // Read access is enough to view the designer. Every handler that changes the form or
            // the table checks Modify again on its own.
            if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Read"))
            {
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Read");
                return;
            }


            Functions.RedirectExpressEdition("CMSDesk.TemplateDesigner");
            lblAttributes.Text = ResMan.GetString("TemplateDesigner.Attributes");
            lblProperties.Text = ResMan.GetString("TemplateDesigner.AttributeProperties");
            btnDeleteAttribute.ToolTip = ResMan.GetString("TemplateDesigner.DeleteAttribute");
            btnNewAttribute.ToolTip = ResMan.GetString("TemplateDesigner.NewAttribute");
            btnDownAttribute.ToolTip = ResMan.GetString("TemplateDesigner.DownAttribute");
            btnUpAttribute.ToolTip = ResMan.GetString("TemplateDesigner.UpAttribute");
            lblAttributeName.Text = ResMan.GetString("TemplateDesigner.AttributeName");
            lblAttributeSize.Text = ResMan.GetString("TemplateDesigner.AttributeSize");
            lblAttributeType.Text = ResMan.GetString("TemplateDesigner.AttributeType");
            lblFieldCaption.Text = ResMan.GetString("TemplateDesigner.FieldCaption");
            lblFieldDescription.Text = ResMan.GetString("TemplateDesigner.FieldDescription");
            lblFieldType.Text = ResMan.GetString("TemplateDesigner.FieldType");
            btnOK.Text = ResMan.GetString("TemplateDesigner.OK");
            lblAttributeAllowEmpty.Text = ResMan.GetString("TemplateDesigner.AttributeAllowEmpty");
            lblDefaultValue.Text = ResMan.GetString("TemplateDesigner.DefaultValue");
            chkDisplayInForm.Text = ResMan.GetString("TemplateDesigner.DisplayInForm");
            // The localized confirmation text sits in a hidden span with id confirmdelete. The
            // delete button's onclick returns the result of confirmDelete(), so a false return
            // cancels the postback before btnDeleteAttribute_Click runs.
            ltlConfirmText.Text = "<span id=\"confirmdelete\" style=\"display:none\">" + ResMan.GetString("TemplateDesigner.ConfirmDelete") + "</span>";
            btnDeleteAttribute.Attributes.Add("onclick", "javascript:return confirmDelete();");

            lblTextAreaCols.Text = ResMan.GetString("TemplateDesigner.TextAreaCols");
            lblTextAreaRows.Text = ResMan.GetString("TemplateDesigner.TextAreaRows");
            lblTextAreaSize.Text = ResMan.GetString("TemplateDesigner.TextAreaSize");
            lblHTMLAreaHeight.Text = ResMan.GetString("TemplateDesigner.HTMLAreaHeight");
            lblHTMLAreaWidth.Text = ResMan.GetString("TemplateDesigner.HTMLAreaWidth");
            lblHTMLAreaSize.Text = ResMan.GetString("TemplateDesigner.HTMLAreaSize");
            radDropDownListOptions.Text = ResMan.GetString("TemplateDesigner.DropDownListOptions");
            radDropDownListSQL.Text = ResMan.GetString("TemplateDesigner.DropDownListSQL");
            radMultipleChoiceOptions.Text = ResMan.GetString("TemplateDesigner.MultipleChoiceOptions");
            radMultipleChoiceSQL.Text = ResMan.GetString("TemplateDesigner.MultipleChoiceSQL");
            chkCalendarSettingsEditTime.Text = ResMan.GetString("TemplateDesigner.CalendarSettingsEditTime");
            lblUserControlSettingsName.Text = ResMan.GetString("TemplateDesigner.UserControlSettingsName");

            // The type list is filled only on the first request because ListBox items are restored
            // from view state on postbacks. LoadAttributeTypes also returns early when items
            // already exist.
            if (!Page.IsPostBack)
            {
                LoadAttributeTypes();
            }


            // These outputs are reset on every request, so a message or alert script appears only
            // on the response where a handler set it.
            lblInfo.Text = "";
            lblErrorMessage.Text = "";
            ltlScript.Text = "";
        }

        /// <summary>
        /// Rebuilds the field list from the /form/field elements in document order. Each item's
        /// text and value are the field's column attribute, which also lets the "#new#" placeholder
        /// vanish on reload. The first item is selected, so callers that want to keep a selection
        /// reassign SelectedValue afterwards, as the move and save handlers do.
        /// </summary>
        private void LoadAttributes()
        {
            XmlDocument xml = null;
            XmlNodeList fields = null;
            XmlNode field = null;

            // GetFormXML reads the file again on each call, so the list always shows the state on
            // disk, not a cached copy.
            xml = GetFormXML();
            fields = xml.SelectNodes("/form/field");
            lstAttributes.Items.Clear();
            foreach (XmlNode field_loopVariable in fields)
            {
                field = field_loopVariable;
                lstAttributes.Items.Add(new System.Web.UI.WebControls.ListItem(field.Attributes["column"].Value, field.Attributes["column"].Value));
            }
            lstAttributes.SelectedIndex = 0;
        }

        /// <summary>
        /// Builds the form file path from the three FormName parts. For example, "ns.cls.edit"
        /// becomes metadata root\ns\cls\forms\edit.config. Fewer than three parts makes the
        /// indexing throw.
        /// </summary>
        private string GetFormFilePath()
        {
            return Functions.GetMetadataPath() + "\\" +
                   FormName.Split('.')[0] + "\\" +
                   FormName.Split('.')[1] + "\\forms\\" +
                   FormName.Split('.')[2] + ".config";
        }

        /// <summary>
        /// Returns the form document. When the file is missing or holds no field elements, a new
        /// document is built from the class schema and saved to the form path before it is
        /// returned. Every caller therefore works on a document with fields and an existing file.
        /// Each call gives a separate instance, so callers change it and save it themselves.
        /// </summary>
        private XmlDocument GetFormXML()
        {
            XmlDocument xmlFile = null;

            if (File.Exists(GetFormFilePath()))
            {
                xmlFile = new XmlDocument();

                // Load xml file
                xmlFile.Load(GetFormFilePath());
            }

            // The null test comes first, so SelectNodes is never called on a document that was not
            // loaded.
            if (((xmlFile == null)) || (xmlFile.SelectNodes("/form/field").Count == 0))
            {
                xmlFile = MetadataProvider.GetFormXMLFromSchema(GetClassName());

                Functions.EnsureDiskPath(GetFormFilePath(), Functions.GetMetadataPath());
                xmlFile.Save(GetFormFilePath());
            }

            return xmlFile;
        }

        private string GetConfigPath()
        {
            return Functions.GetMetadataPath() + "\\" +
                   FormName.Split('.')[0] + "\\" +
                   FormName.Split('.')[1] + "\\schema.config";
        }

        /// <summary>
        /// The first two FormName parts, for example "ns.cls" from "ns.cls.edit". This is the key
        /// under which MetadataProvider keeps the class settings, schema and queries.
        /// </summary>
        private string GetClassName()
        {
            return FormName.Split('.')[0] + "." +
                   FormName.Split('.')[1];
        }

        /// <summary>
        /// Moves the selected field one place up by moving its XML element in front of its previous
        /// sibling. It then saves the file, reloads the list and reselects the same column, so the
        /// selection follows the moved field.
        /// </summary>
        private void btnUpAttribute_Click(object sender, System.Web.UI.ImageClickEventArgs e)
        {
            if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Modify"))
            {
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Modify");
                return;
            }

            string column = null;
            XmlDocument xml = null;
            XmlNode field = null;

            // The index-0 guard matters because, for the first element, PreviousSibling is null.
            // InsertBefore with a null reference node would append the field at the end instead of
            // leaving it in place.
            if (((lstAttributes.SelectedValue + "") == "") || (lstAttributes.SelectedIndex == 0))
            {
                return;
            }

            xml = GetFormXML();
            column = lstAttributes.SelectedValue;
            // The element is looked up by its column attribute on a freshly loaded document, so
            // the list value must match the attribute exactly.
            field = xml.SelectSingleNode("/form/field[@column='" + column + "']");
            if (field == null)
            {
                return;
            }
            // InsertBefore on a node that is already in the tree moves it rather than copying it,
            // so the element count stays the same.
            field.ParentNode.InsertBefore(field, field.PreviousSibling);
            xml.Save(GetFormFilePath());

            LoadAttributes();
            lstAttributes.SelectedValue = column;
        }

        /// <summary>
        /// Mirror of the up move: the field is placed after its next sibling, which swaps the two.
        /// It then saves, reloads and reselects the column.
        /// </summary>
        private void btnDownAttribute_Click(object sender, System.Web.UI.ImageClickEventArgs e)
        {
            if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Modify"))
            {
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Modify");
                return;
            }

            string column = null;
            XmlDocument xml = null;
            XmlNode field = null;

            // No move is done for the last list item or when nothing is selected. The NextSibling
            // check below also covers the case where the list and the file disagree.
            if (((lstAttributes.SelectedValue + "") == "") || (lstAttributes.SelectedIndex >= (lstAttributes.Items.Count - 1)))
            {
                return;
            }

            xml = GetFormXML();
            column = lstAttributes.SelectedValue;
            field = xml.SelectSingleNode("/form/field[@column='" + column + "']");
            if (field == null || field.NextSibling == null)
            {
                return;
            }
            // InsertAfter with the neighbour as the reference node moves the field one place down.
            // The two elements trade places.
            field.ParentNode.InsertAfter(field, field.NextSibling);
            xml.Save(GetFormFilePath());

            LoadAttributes();
            lstAttributes.SelectedValue = column;
        }

        private void chkDisplayInForm_CheckedChanged(object sender, System.EventArgs e)
        {
            ShowOrHideFieldDetails();
        }

        /// <summary>
        /// While an unsaved "#new#" placeholder is in the list, any other selection is forced back
        /// to it with an alert. This stops the unsaved field from being dropped by clicking another
        /// field. Without a placeholder the chosen field is loaded from the file.
        /// </summary>
        private void lstAttributes_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            int i = 0;

            for (i = 0; (i <= lstAttributes.Items.Count - 1); i++)
            {
                if (lstAttributes.Items[i].Value == "#new#")
                {
                    lstAttributes.SelectedValue = "#new#";
                    ShowMessage(ResMan.GetString("TemplateDesigner.AlertSaveNewFieldOrDeleteItFirst"));
                    EnableFieldEditing();
                    return;
                }
            }

            LoadSelectedField();
        }

        /// <summary>
        /// Loads the selected field from the file into the controls. It records
        /// ViewState["originalColumn"], which SaveSelectedField uses to tell new fields from
        /// existing ones and to detect renames. It also snapshots the type, size and nullability,
        /// which AlterTableColumn compares against to skip an unneeded ALTER COLUMN. The steps run
        /// in order: column type, then the field type list, then the field type, then the settings,
        /// then panel visibility.
        /// </summary>
        private void LoadSelectedField()
        {
            XmlDocument xml = null;
            XmlNode field = null;
            bool systemField = false;

            xml = GetFormXML();
            field = xml.SelectSingleNode("/form/field[@column='" + lstAttributes.SelectedValue + "']");
            // Compared case-sensitively with "true". A missing attribute gives null and so counts
            // as a non-system field.
            systemField = (GetAttributeValue(field, "system") == "true");

            txtAttributeName.Text = GetAttributeValue(field, "column");
            ViewState["originalColumn"] = GetAttributeValue(field, "column");
            txtAttributeSize.Text = GetAttributeValue(field, "columnsize");
            if (field.Attributes["defaultvalue"] == null)
            {
                txtDefaultValue.Text = "";
            }
            else
            {
                txtDefaultValue.Text = field.Attributes["defaultvalue"].Value;
            }

            // The type list can still be empty if FormName is set before this control's Page_Load
            // has filled it. Filling it here lets the SelectedValue assignment below find its
            // item.
            if (lstAttributeType.Items.Count == 0)
            {
                LoadAttributeTypes();
            }
            // The stored columntype must be one of the six values added by LoadAttributeTypes,
            // because ListControl.SelectedValue throws for a value that is not in the list.
            lstAttributeType.SelectedValue = GetAttributeValue(field, "columntype");
            // The field type choices depend on the column type, so the list is rebuilt after the
            // type is set and before the stored fieldtype is selected.
            FillFieldTypes();
            chkAllowEmpty.Checked = (GetAttributeValue(field, "allowempty") == "true");
            chkDisplayInForm.Checked = (GetAttributeValue(field, "visible") == "true");
            lstFieldType.SelectedValue = GetAttributeValue(field, "fieldtype");
            txtDescription.Text = GetAttributeValue(field, "fielddescription");
            txtFieldCaption.Text = GetAttributeValue(field, "fieldcaption");

            // Snapshot of the column definition as loaded. AlterTableColumn runs ALTER COLUMN only
            // when the type, size or nullability differs from these values.
            ViewState["previousColumnType"] = lstAttributeType.SelectedValue;
            ViewState["previousColumnSize"] = txtAttributeSize.Text;
            ViewState["previousColumnNull"] = chkAllowEmpty.Checked;

            // Resets these advanced inputs to their defaults, with options mode chosen and
            // edit-time checked. The switch below then fills only the inputs for this field's
            // type, so values shown for a previously selected field do not linger.
            txtTextAreaCols.Text = "";
            txtTextAreaRows.Text = "";
            txtHTMLAreaHeight.Text = "";
            txtHTMLAreaWidth.Text = "";
            radDropDownListOptions.Checked = true;
            radDropDownListSQL.Checked = false;
            radMultipleChoiceOptions.Checked = true;
            radMultipleChoiceSQL.Checked = false;
            txtDropDownListOptions.Text = "";
            txtMultipleChoiceOptions.Text = "";
            chkCalendarSettingsEditTime.Checked = true;
            txtUserControlSettingsName.Text = "";

            // The mere presence of isPK, whatever its value, locks the default value, the column
            // type and allow-empty. Save and delete look at the value "true" instead.
            if (field.Attributes["isPK"] == null)
            {
                EnableFieldEditing();
            }
            else
            {
                DisableFieldEditing();
            }

            // System fields also lock the name and size boxes, on top of the locks set by
            // DisableFieldEditing.
            if (systemField)
            {
                DisableFieldEditing();
                txtAttributeName.Enabled = false;
                txtAttributeSize.Enabled = false;
            }

            // GetAttributeValue returns null for a missing attribute, so fields without a
            // fieldtype skip the settings switch entirely.
            if (GetAttributeValue(field, "fieldtype") != null)
            {
                switch (GetAttributeValue(field, "fieldtype").ToLower())
                {
                    // Each settings child element is copied as text into its box. A missing
                    // element leaves the box empty.
                    case "textarea":
                        if ((field.SelectSingleNode("settings/cols") != null))
                        {
                            txtTextAreaCols.Text = field.SelectSingleNode("settings/cols").InnerText;
                        }
                        else
                        {
                            txtTextAreaCols.Text = "";
                        }
                        if ((field.SelectSingleNode("settings/rows") != null))
                        {
                            txtTextAreaRows.Text = field.SelectSingleNode("settings/rows").InnerText;
                        }
                        else
                        {
                            txtTextAreaRows.Text = "";
                        }
                        if ((field.SelectSingleNode("settings/size") != null))
                        {
                            txtTextAreaSize.Text = field.SelectSingleNode("settings/size").InnerText;
                        }
                        else
                        {
                            txtTextAreaSize.Text = "";
                        }
                        break;
                    case "htmlarea":
                        if ((field.SelectSingleNode("settings/width") != null))
                        {
                            txtHTMLAreaWidth.Text = field.SelectSingleNode("settings/width").InnerText;
                        }
                        else
                        {
                            txtHTMLAreaWidth.Text = "";
                        }

                        if ((field.SelectSingleNode("settings/height") != null))
                        {
                            txtHTMLAreaHeight.Text = field.SelectSingleNode("settings/height").InnerText;
                        }
                        else
                        {
                            txtHTMLAreaHeight.Text = "";
                        }
                        if ((field.SelectSingleNode("settings/size") != null))
                        {
                            txtHTMLAreaSize.Text = field.SelectSingleNode("settings/size").InnerText;
                        }
                        else
                        {
                            txtHTMLAreaSize.Text = "";
                        }
                        break;
                    // Drop-down lists and radio buttons share one settings panel. A stored query
                    // switches the panel to SQL mode and puts the query text in the box. Stored
                    // option items are appended as "value;text" lines ending in CRLF, so items
                    // (1,Yes) and (0,No) become "1;Yes\r\n0;No\r\n". SaveSelectedField splits this
                    // same format back into items.
                    case "dropdownlist":
                    case "radiobuttons":
                        if ((field.SelectSingleNode("settings/query") != null))
                        {
                            radDropDownListSQL.Checked = true;
                            radDropDownListOptions.Checked = false;
                            txtDropDownListOptions.Text = field.SelectSingleNode("settings/query").InnerText;
                        }
                        if ((field.SelectSingleNode("settings/options") != null))
                        {
                            XmlNode item = null;
                            foreach (XmlNode item_loopVariable in field.SelectNodes("settings/options/item"))
                            {
                                item = item_loopVariable;
                                txtDropDownListOptions.Text += item.Attributes["value"].Value + ";" + item.Attributes["text"].Value + "\r\n";
                            }
                        }
                        break;
                    // Same layout as the drop-down case but with the multiple-choice controls. Any
                    // query text and option lines are written into txtMultipleChoiceOptions.
                    case "multiplechoice":
                        if ((field.SelectSingleNode("settings/query") != null))
                        {
                            radMultipleChoiceSQL.Checked = true;
                            radMultipleChoiceOptions.Checked = false;
                            txtMultipleChoiceOptions.Text = field.SelectSingleNode("settings/query").InnerText;
                        }
                        if ((field.SelectSingleNode("settings/options") != null))
                        {
                            XmlNode item = null;
                            foreach (XmlNode item_loopVariable in field.SelectNodes("settings/options/item"))
                            {
                                item = item_loopVariable;
                                txtMultipleChoiceOptions.Text += item.Attributes["value"].Value + ";" + item.Attributes["text"].Value + "\r\n";
                            }
                        }
                        break;
                    // Only "true", compared case-insensitively, checks the box. If the editTime
                    // element is absent, the box keeps the checked default set above.
                    case "calendar":
                        if ((field.SelectSingleNode("settings/editTime") != null))
                        {
                            if (field.SelectSingleNode("settings/editTime").InnerText.ToLower() == "true")
                            {
                                chkCalendarSettingsEditTime.Checked = true;
                            }
                            else
                            {
                                chkCalendarSettingsEditTime.Checked = false;
                            }
                        }
                        break;
                    case "usercontrol":
                        if ((field.SelectSingleNode("settings/controlname") != null))
                        {
                            txtUserControlSettingsName.Text = field.SelectSingleNode("settings/controlname").InnerText;
                        }
                        break;
                    default:
                        break;
                }
            }

            // Runs after chkDisplayInForm has been set from the visible attribute, so the caption,
            // description and type controls match the loaded field.
            ShowOrHideFieldDetails();

            // System fields skip this step so their size box stays disabled even for text columns.
            // For other fields, size is enabled only for text and cleared for every other type.
            if (!systemField)
            {
                EnableOrDisableAttributeSize();
            }

            ShowAdvancedOptions();
        }

        /// <summary>
        /// Returns null, not "", when the attribute is absent, so callers can tell a missing
        /// attribute from an empty one. The node must not be null.
        /// </summary>
        private string GetAttributeValue(XmlNode node, string attributeName)
        {
            if (node.Attributes[attributeName] == null)
            {
                return null;
            }
            return node.Attributes[attributeName].Value;
        }

        private void ShowOrHideFieldDetails()
        {
            if (chkDisplayInForm.Checked)
            {
                ShowFieldDetails();
            }
            else
            {
                HideFieldDetails();
            }
        }

        /// <summary>
        /// The field type list is re-enabled by removing the HTML disabled attribute that
        /// HideFieldDetails adds. The list's Enabled property is not used for this.
        /// </summary>
        private void ShowFieldDetails()
        {
            pnlDisplayInForm.Enabled = true;
            txtFieldCaption.ReadOnly = false;
            txtDescription.ReadOnly = false;
            if (lstFieldType.Attributes["disabled"] != null)
            {
                lstFieldType.Attributes.Remove("disabled");
            }
        }

        /// <summary>
        /// Browsers do not post the value of a control with the HTML disabled attribute, so the
        /// field type list sends no selection while it is hidden this way.
        /// </summary>
        private void HideFieldDetails()
        {
            pnlDisplayInForm.Enabled = false;
            txtFieldCaption.ReadOnly = true;
            txtDescription.ReadOnly = true;
            lstFieldType.Attributes.Add("disabled", "true");
        }

        /// <summary>
        /// Locks only the three controls that define the column's database form apart from the name
        /// and size. Those two are handled by the callers.
        /// </summary>
        private void DisableFieldEditing()
        {
            txtDefaultValue.Enabled = false;
            lstAttributeType.Enabled = false;
            chkAllowEmpty.Enabled = false;
        }

        private void EnableFieldEditing()
        {
            txtDefaultValue.Enabled = true;
            lstAttributeType.Enabled = true;
            chkAllowEmpty.Enabled = true;
        }

        /// <summary>
        /// Checks the inputs and gathers every failure into one space-separated message. It saves
        /// only when there are no errors. Name checks: the name must be non-empty after trimming,
        /// must start with a letter, and must not contain any character from the listed set. A text
        /// column needs a positive integer size, and a displayed field needs a caption.
        /// </summary>
        private void btnOK_Click(object sender, System.EventArgs e)
        {
            if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Modify"))
            {
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Modify");
                return;
            }

            int i = 0;
            string errorString = "";

            txtAttributeName.Text = txtAttributeName.Text.Trim();

            if ((txtAttributeName.Text + "") == "")
            {
                errorString = errorString + ResMan.GetString("TemplateDesigner.ErrorEmptyAttributeName") + " ";
            }
            // Only the first character is checked. char.IsLetter accepts any Unicode letter, so a
            // name like "Ä1" passes this check.
            if (((txtAttributeName.Text + "") != "") && (!System.Char.IsLetter(char.Parse(txtAttributeName.Text.Substring(0, 1)))))
            {
                errorString = errorString + ResMan.GetString("TemplateDesigner.ErrorAttributeNameDoesNotStartWithLetter") + " ";
            }
            if (lstAttributeType.SelectedValue.ToLower() == "text")
            {
                if ((txtAttributeSize.Text + "") == "")
                {
                    errorString = errorString + ResMan.GetString("TemplateDesigner.ErrorEmptyAttributeSize") + " ";
                }
                else
                {
                    // int.Parse throws for non-numeric or out-of-range text, and a value of zero
                    // or less is turned into an exception too. All three cases lead to the same
                    // message. For example, "abc", "0" and "-5" are rejected and "100" is
                    // accepted.
                    try
                    {
                        if (((lstAttributeType.SelectedValue.ToLower() == "text")) && (int.Parse(txtAttributeSize.Text) <= 0))
                        {
                            throw new Exception("");
                        }
                    }
                    catch
                    {
                        errorString = errorString + ResMan.GetString("TemplateDesigner.ErrorInvalidAttributeSize") + " ";
                    }
                    try
                    {
                        if (((lstFieldType.SelectedValue.ToLower() == "htmlarea")) && (int.Parse(txtAttributeSize.Text) < -1))
                        {
                            throw new Exception("");
                        }
                    }
                    catch
                    {
                        errorString = errorString + ResMan.GetString("TemplateDesigner.HtmlArea.ErrorInvalidAttributeSize") + " ";
                    }
                }
            }

            // A caption is required only when the field is shown in the form. Hidden fields may
            // keep an empty caption.
            if ((chkDisplayInForm.Checked) && ((txtFieldCaption.Text.Trim() + "") == ""))
            {
                errorString = errorString + ResMan.GetString("TemplateDesigner.ErrorEmptyFieldCaption") + " ";
            }

            // Every forbidden character found adds the message once, followed by the full
            // character list. A name such as "a-b c" contains '-' and ' ' and so gets the message
            // twice. InStr returns a 1-based position or 0, so a result above 0 means the
            // character is present.
            for (i = 0; (i <= (".,;'`:/\\*|?\"&%$!-+=()[]{} ".Length - 1)); i++)
            {
                if (Strings.InStr(txtAttributeName.Text, "" + ".,;'`:/\\*|?\"&%$!-+=()[]{} "[i], Microsoft.VisualBasic.CompareMethod.Binary) > 0)
                {
                    errorString = errorString + ResMan.GetString("TemplateDesigner.ErrorInvalidCharacter") + ".,;'`:/\\*|?\"&%$!-+=()[]{} .";
                }
            }

            if ((errorString + "") != "")
            {
                lblErrorMessage.Text = errorString;
            }
            else
            {
                lblErrorMessage.Text = "";
                SaveSelectedField();
            }
        }

        /// <summary>
        /// Applies the edited field to the table and the form file. A connection and transaction
        /// are opened first, and every early return rolls back and closes them. A blank
        /// originalColumn selects the new-field path (ADD COLUMN), and otherwise the existing field
        /// is renamed or altered. The XML attributes and settings are then written, the file is
        /// saved and the transaction is committed.
        /// </summary>
        private void SaveSelectedField()
        {
            XmlDocument xml = GetFormXML();
            XmlNode field = null;
            string errorString = null;

            SqlConnection cn = new SqlConnection(Functions.GetConnectionString());
            SqlTransaction trans = null;
            if (cn.State != ConnectionState.Open)
            {
                cn.Open();
            }
            if (trans == null)
            {
                trans = cn.BeginTransaction();
            }


            // Permission is checked again after the connection is open, so this refusal path must
            // roll back and close before redirecting.
            if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Modify"))
            {
                if (trans != null)
                {
                    trans.Rollback();
                }

                if (cn.State == System.Data.ConnectionState.Open)
                {
                    cn.Close();
                }
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Modify");
                return;
            }

            // check for duplicate column names
            //txtAttributeName.Text is the new name
            if (Convert.ToString(ViewState["originalColumn"]) != txtAttributeName.Text)
            {
                // Runs only when the name differs from the loaded one. For a new field
                // originalColumn is "", so any existing field with the entered name blocks the
                // save. The XPath comparison is case-sensitive.
                if (xml.SelectSingleNode("/form/field[@column='" + txtAttributeName.Text + "']") != null)
                {
                    lblErrorMessage.Text = ResMan.GetString("TemplateDesigner.ErrorExistingColumnName");
                    if (trans != null)
                    {
                        trans.Rollback();
                    }

                    if (cn.State == System.Data.ConnectionState.Open)
                    {
                        cn.Close();
                    }
                    return;
                }
            }

            // New field path. The element is added to the in-memory document before validation.
            // Any error return below leaves the file unsaved, so that element is discarded with
            // the document.
            if ((Convert.ToString(ViewState["originalColumn"]) + "") == "")
            {
                //create new field
                field = xml.CreateNode(XmlNodeType.Element, "", "field", "");
                xml.DocumentElement.AppendChild(field);

                // Appending "" turns the null errorString into "". Appending a null result from
                // ValidateAdvancedOptions then keeps it "", so the empty-string tests below work.
                errorString += "";

                errorString += ValidateAdvancedOptions();

                if ((errorString + "") == "")
                {
                    string defaultVal;
                    defaultVal = null;
                    // A NOT NULL column with no default gets one filled into the text box.
                    // Integer, double and boolean get "0", and datetime gets today's date in the
                    // current culture's format. Text and longtext stay empty. The box is
                    // overwritten, so the filled value is shown and also stored in the XML.
                    if (((!chkAllowEmpty.Checked)) && ((txtDefaultValue.Text.Trim() + "") == ""))
                    {
                        switch (lstAttributeType.SelectedValue)
                        {
                            case "integer":
                            case "double":
                            case "boolean":
                                txtDefaultValue.Text = "0";
                                break;
                            case "datetime":
                                txtDefaultValue.Text = DateAndTime.Now.Date.ToString();
                                break;
                        }
                    }
                    // defaultVal stays null only when the column allows nulls and the box is
                    // empty. In that case AlterTableColumn adds no default for numeric or date
                    // types.
                    if (!chkAllowEmpty.Checked)
                    {
                        defaultVal = txtDefaultValue.Text;
                    }
                    if ((txtDefaultValue.Text + "") != "")
                    {
                        defaultVal = txtDefaultValue.Text;
                    }

                    // Normalizes the default for the column type. A failed parse replaces the
                    // default with a fallback and sets errorString by assignment. The ALTER below
                    // still runs inside the transaction, but the non-empty message then makes the
                    // check that follows roll it back. For boolean, only 0 or 1 pass, so "2" and
                    // "true" both give the boolean error.
                    if ((defaultVal != null) && ((defaultVal + "") != ""))
                    {
                        switch (lstAttributeType.SelectedValue)
                        {
                            case "integer":
                                try
                                {
                                    defaultVal = int.Parse(defaultVal).ToString();
                                }
                                catch
                                {
                                    defaultVal = "0";
                                    errorString = ResMan.GetString("TemplateDesigner.ErrorDefaultValueInteger");
                                }
                                break;
                            case "double":
                                try
                                {
                                    defaultVal = double.Parse(defaultVal).ToString();
                                }
                                catch
                                {
                                    defaultVal = "0";
                                    errorString = ResMan.GetString("TemplateDesigner.ErrorDefaultValueDouble");
                                }
                                break;
                            case "boolean":
                                try
                                {
                                    int tmp = int.Parse(defaultVal);
                                    if (tmp == 0)
                                    {
                                        defaultVal = "0";
                                    }
                                    else if (tmp == 1)
                                    {
                                        defaultVal = "1";
                                    }
                                    else
                                    {
                                        defaultVal = "0";
                                        errorString = ResMan.GetString("TemplateDesigner.ErrorDefaultValueBoolean");
                                    }
                                }
                                catch
                                {
                                    defaultVal = "0";
                                    errorString = ResMan.GetString("TemplateDesigner.ErrorDefaultValueBoolean");
                                }
                                break;
                            case "datetime":
                                try
                                {
                                    defaultVal = DateTime.Parse(defaultVal).ToString();
                                }
                                catch
                                {
                                    defaultVal = "12:00:00";
                                    errorString = ResMan.GetString("TemplateDesigner.ErrorDefaultValueDateTime");
                                }
                                break;
                        }
                    }


                    // newColumn is true, so AlterTableColumn emits ADD with the default constraint
                    // inline. It returns null on success, which leaves errorString unchanged.
                    errorString += AlterTableColumn(ref cn, ref trans, txtAttributeName.Text, lstAttributeType.SelectedValue, txtAttributeSize.Text, chkAllowEmpty.Checked, true, defaultVal);
                }

                if ((errorString + "") != "")
                {
                    lblErrorMessage.Text = errorString;
                    if (trans != null)
                    {
                        trans.Rollback();
                    }

                    if (cn.State == System.Data.ConnectionState.Open)
                    {
                        cn.Close();
                    }
                    return;
                }
            }
            else
            {
                //update existing field
                field = xml.SelectSingleNode("/form/field[@column='" + Convert.ToString(ViewState["originalColumn"]) + "']");
                // A field whose isPK is "true" must stay an integer, NOT NULL column shown as a
                // label. All three rules are checked, and any failures are shown together behind a
                // common prefix.
                if ((field.Attributes["isPK"] != null) && (field.Attributes["isPK"].Value == "true"))
                {
                    if ((lstAttributeType.SelectedValue != "integer"))
                    {
                        errorString += ResMan.GetString("TemplateDesigner.ErrorPKNotInteger");
                    }
                    if ((chkAllowEmpty.Checked))
                    {
                        errorString += ResMan.GetString("TemplateDesigner.ErrorPKAllowsNulls");
                    }
                    if ((lstFieldType.SelectedValue != "label"))
                    {
                        errorString += ResMan.GetString("TemplateDesigner.ErrorPKisNotLabel");
                    }
                    if ((errorString + "") != "")
                    {
                        lblErrorMessage.Text = ResMan.GetString("TemplateDesigner.ErrorPKThisIsPK") + errorString;
                        if (trans != null)
                        {
                            trans.Rollback();
                        }

                        if (cn.State == System.Data.ConnectionState.Open)
                        {
                            cn.Close();
                        }
                        return;
                    }
                }

                errorString += ValidateAdvancedOptions();

                if ((errorString + "") != "")
                {
                    lblErrorMessage.Text = errorString;
                    if (trans != null)
                    {
                        trans.Rollback();
                    }

                    if (cn.State == System.Data.ConnectionState.Open)
                    {
                        cn.Close();
                    }
                    return;
                }

                // The rename runs before any type change, so AlterTableColumn below works on the
                // new column name. On success the result "" keeps errorString empty.
                if (field.Attributes["column"].Value != txtAttributeName.Text)
                {
                    errorString = AlterTableRenameColumn(ref cn, ref trans, Convert.ToString(ViewState["originalColumn"]), txtAttributeName.Text);
                }

                string defaultVal;
                defaultVal = null;
                // The column is altered only for non-key fields where something differs from the
                // stored XML. That means the type, the allow-empty flag, the trimmed size, or a
                // default that is missing or different. The single | operators evaluate every
                // operand, so columntype, allowempty and columnsize must all exist on the element.
                if (((field.Attributes["isPK"] == null)) && (((field.Attributes["columntype"].Value != lstAttributeType.SelectedValue)) | ((field.Attributes["allowempty"].Value == "true") && (!chkAllowEmpty.Checked)) | ((field.Attributes["allowempty"].Value == "false") && (chkAllowEmpty.Checked)) | ((field.Attributes["columnsize"].Value.Trim() != txtAttributeSize.Text.Trim())) | (((field.Attributes["defaultvalue"] == null)) || ((field.Attributes["defaultvalue"].Value != txtDefaultValue.Text)))))
                {
                    if (((!chkAllowEmpty.Checked)) && ((txtDefaultValue.Text.Trim() + "") == ""))
                    {
                        switch (lstAttributeType.SelectedValue)
                        {
                            case "integer":
                            case "double":
                            case "boolean":
                                txtDefaultValue.Text = "0";
                                break;
                            case "datetime":
                                txtDefaultValue.Text = DateAndTime.Now.Date.ToString();
                                break;
                        }
                    }
                    if (!chkAllowEmpty.Checked)
                    {
                        defaultVal = txtDefaultValue.Text;
                    }
                    if ((txtDefaultValue.Text + "") != "")
                    {
                        defaultVal = txtDefaultValue.Text;
                    }

                    if ((defaultVal != null) && ((defaultVal + "") != ""))
                    {
                        switch (lstAttributeType.SelectedValue)
                        {
                            case "integer":
                                try
                                {
                                    defaultVal = int.Parse(defaultVal).ToString();
                                }
                                catch
                                {
                                    defaultVal = "0";
                                    errorString = ResMan.GetString("TemplateDesigner.ErrorDefaultValueInteger");
                                }
                                break;
                            case "double":
                                try
                                {
                                    defaultVal = double.Parse(defaultVal).ToString();
                                }
                                catch
                                {
                                    defaultVal = "0";
                                    errorString = ResMan.GetString("TemplateDesigner.ErrorDefaultValueDouble");
                                }
                                break;
                            case "boolean":
                                try
                                {
                                    int tmp = int.Parse(defaultVal);
                                    if (tmp == 0)
                                    {
                                        defaultVal = "0";
                                    }
                                    else if (tmp == 1)
                                    {
                                        defaultVal = "1";
                                    }
                                    else
                                    {
                                        defaultVal = "0";
                                        errorString = ResMan.GetString("TemplateDesigner.ErrorDefaultValueBoolean");
                                    }
                                }
                                catch
                                {
                                    defaultVal = "0";
                                    errorString = ResMan.GetString("TemplateDesigner.ErrorDefaultValueBoolean");
                                }
                                break;
                            case "datetime":
                                try
                                {
                                    defaultVal = DateTime.Parse(defaultVal).ToString();
                                }
                                catch
                                {
                                    defaultVal = "12:00:00";
                                    errorString = ResMan.GetString("TemplateDesigner.ErrorDefaultValueDateTime");
                                }
                                break;
                        }
                    }

                    // A rename failure or a bad default skips the ALTER. The message is then
                    // reported below with the database-structure prefix.
                    if ((errorString + "") == "")
                    {
                        errorString += AlterTableColumn(ref cn, ref trans, txtAttributeName.Text, lstAttributeType.SelectedValue, txtAttributeSize.Text, chkAllowEmpty.Checked, false, defaultVal);
                    }
                }

                if ((errorString + "") != "")
                {
                    lblErrorMessage.Text = ResMan.GetString("TemplateDesigner.ErrorDatabaseStructure") + " " + errorString;
                    if (trans != null)
                    {
                        trans.Rollback();
                    }

                    if (cn.State == System.Data.ConnectionState.Open)
                    {
                        cn.Close();
                    }
                    return;
                }
            }


            // Both paths end here and write the same attributes. defaultvalue takes the box text,
            // including any implicit default filled above, rather than the normalized defaultVal.
            SetAttribute(xml, field, "column", txtAttributeName.Text.Trim());
            SetAttribute(xml, field, "columntype", lstAttributeType.SelectedValue);
            SetAttribute(xml, field, "columnsize", txtAttributeSize.Text.Trim());
            if (chkAllowEmpty.Checked)
            {
                SetAttribute(xml, field, "allowempty", "true");
            }
            else
            {
                SetAttribute(xml, field, "allowempty", "false");
            }
            SetAttribute(xml, field, "defaultvalue", txtDefaultValue.Text);

            // A displayed field gets its caption, type and description, plus a settings element
            // built from scratch for its field type. The new element replaces any existing one.
            if (chkDisplayInForm.Checked)
            {
                SetAttribute(xml, field, "visible", "true");
                SetAttribute(xml, field, "fieldcaption", txtFieldCaption.Text.Trim());
                SetAttribute(xml, field, "fieldtype", lstFieldType.SelectedValue);
                SetAttribute(xml, field, "fielddescription", txtDescription.Text.Trim());
                // settings
                XmlNode settings = xml.CreateNode(XmlNodeType.Element, "", "settings", "");
                switch (lstFieldType.SelectedValue.ToLower())
                {
                    case "textarea":
                        settings.InnerXml = "<cols>" + txtTextAreaCols.Text + "</cols><rows>" + txtTextAreaRows.Text + "</rows><size>" + txtTextAreaSize.Text + "</size>";
                        break;
                    case "htmlarea":
                        settings.InnerXml = "<width>" + txtHTMLAreaWidth.Text + "</width><height>" + txtHTMLAreaHeight.Text + "</height><size>" + txtHTMLAreaSize.Text + "</size>";
                        break;
                    case "dropdownlist":
                    case "radiobuttons":
                        // In SQL mode the query is stored as the element's text. The DOM escapes
                        // it, so markup characters in the query do not break the XML.
                        if (radDropDownListSQL.Checked)
                        {
                            XmlNode query = xml.CreateNode(XmlNodeType.Element, "", "query", "");
                            query.InnerText = txtDropDownListOptions.Text;
                            settings.AppendChild(query);
                        }
                        else
                        {
                            XmlNode options = xml.CreateNode(XmlNodeType.Element, "", "options", "");
                            XmlNode item = null;
                            settings.AppendChild(options);
                            // Splits on CRLF and keeps only lines that contain ';'. The first ';'
                            // separates value from text, so "1;Yes" gives value "1" and text
                            // "Yes". The empty line left by the trailing CRLF has no ';' and is
                            // skipped.
                            string[] lines = Strings.Split(txtDropDownListOptions.Text, "\r\n", -1, CompareMethod.Binary);
                            int i = 0;
                            string s = null;
                            for (i = 0; (i <= lines.GetUpperBound(0)); i++)
                            {
                                s = lines[i];
                                item = xml.CreateNode(XmlNodeType.Element, "", "item", "");
                                item.Attributes.Append(xml.CreateAttribute("", "value", ""));
                                item.Attributes.Append(xml.CreateAttribute("", "text", ""));
                                if (s.IndexOf(";") >= 0)
                                {
                                    item.Attributes["value"].Value = s.Substring(0, s.IndexOf(";"));
                                    item.Attributes["text"].Value = s.Substring(s.IndexOf(";") + 1);
                                    options.AppendChild(item);
                                }
                            }
                        }
                        break;
                    case "multiplechoice":
                        if (radMultipleChoiceSQL.Checked)
                        {
                            XmlNode query = xml.CreateNode(XmlNodeType.Element, "", "query", "");
                            query.InnerText = txtMultipleChoiceOptions.Text;
                            settings.AppendChild(query);
                        }
                        else
                        {
                            XmlNode options = xml.CreateNode(XmlNodeType.Element, "", "options", "");
                            XmlNode item = null;
                            settings.AppendChild(options);
                            // Parsed more loosely than drop-down options. The value is set only
                            // when ';' comes after position 0, and the text only when ';' is not
                            // the last character. A line without ';' becomes text only: "abc"
                            // gives value "" and text "abc", and ";x" gives value "" and text "x".
                            // Items with both parts blank, such as empty lines, are dropped.
                            string[] lines = Strings.Split(txtMultipleChoiceOptions.Text, "\r\n", -1, CompareMethod.Binary);
                            int i = 0;
                            string s = null;
                            for (i = 0; (i <= lines.GetUpperBound(0)); i++)
                            {
                                s = lines[i];
                                item = xml.CreateNode(XmlNodeType.Element, "", "item", "");
                                item.Attributes.Append(xml.CreateAttribute("", "value", ""));
                                item.Attributes.Append(xml.CreateAttribute("", "text", ""));
                                if (s.IndexOf(";") > 0)
                                {
                                    item.Attributes["value"].Value = s.Substring(0, s.IndexOf(";"));
                                }
                                if (s.IndexOf(";") < (s.Length - 1))
                                {
                                    item.Attributes["text"].Value = s.Substring(s.IndexOf(";") + 1);
                                }
                                if ((item.Attributes["value"].Value.Trim() + item.Attributes["text"].Value.Trim() + "") != "")
                                {
                                    options.AppendChild(item);
                                }
                            }
                        }
                        break;
                    case "calendar":
                        if (chkCalendarSettingsEditTime.Checked)
                        {
                            settings.InnerXml = "<editTime>true</editTime>";
                        }
                        else
                        {
                            settings.InnerXml = "<editTime>false</editTime>";
                        }
                        break;
                    case "usercontrol":
                        XmlNode controlName = xml.CreateNode(XmlNodeType.Element, "", "controlname", "");
                        controlName.InnerText = txtUserControlSettingsName.Text;
                        settings.AppendChild(controlName);
                        break;
                    default:
                        break;
                }
                // The old settings element is replaced even when the new one is empty. Field types
                // with no advanced settings therefore end up with an empty settings element.
                if (field.SelectSingleNode("settings") != null)
                {
                    field.RemoveChild(field.SelectSingleNode("settings"));
                }
                field.AppendChild(settings);
            }
            else
            {
                // A hidden field only gets visible="false". Its caption, field type, description
                // and settings stay in the file untouched.
                SetAttribute(xml, field, "visible", "false");
            }

            // The file is saved before Commit inside the same try. A failure in either step rolls
            // back the transaction and shows the exception text. The finally block closes the
            // connection on both outcomes.
            try
            {
                xml.Save(GetFormFilePath());
                trans.Commit();
            }
            catch (System.Exception ex)
            {
                trans.Rollback();
                lblErrorMessage.Text = ex.Message;
                return;
            }
            finally
            {
                if (cn.State == System.Data.ConnectionState.Open)
                {
                    cn.Close();
                }
            }
            // The list is rebuilt from the saved file, which removes any "#new#" placeholder, and
            // the saved column is reselected. originalColumn takes the new name, so a second OK on
            // the same field follows the existing-field path.
            LoadAttributes();
            lstAttributes.SelectedValue = field.Attributes["column"].Value;
            lblInfo.Text = ResMan.GetString("TemplateDesigner.InfoChangesSaved");

            ViewState["originalColumn"] = txtAttributeName.Text;
        }

        /// <summary>
        /// Creates the attribute without a namespace if it is missing, then sets its value. Calling
        /// it again for the same attribute overwrites the value rather than duplicating the
        /// attribute.
        /// </summary>
        private void SetAttribute(XmlDocument xml, XmlNode fieldNode, string attributeName, string value)
        {
            if (fieldNode.Attributes[attributeName] == null)
            {
                fieldNode.Attributes.Append(xml.CreateAttribute("", attributeName, ""));
            }
            fieldNode.Attributes[attributeName].Value = value;
        }

        /// <summary>
        /// Changing the column type changes which sizes and field types apply. The size box is
        /// updated first, then the field type list is rebuilt, and only after that are the settings
        /// panels chosen for the new field type.
        /// </summary>
        private void lstAttributeType_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            EnableOrDisableAttributeSize();
            FillFieldTypes();
            ShowAdvancedOptions();
        }

        /// <summary>
        /// Only the text type uses a size, which AlterTableColumn turns into nvarchar(size). For
        /// any other type the box is disabled and cleared, so an empty columnsize is saved to the
        /// XML.
        /// </summary>
        private void EnableOrDisableAttributeSize()
        {
            if (lstAttributeType.SelectedValue == "text")
            {
                txtAttributeSize.Enabled = true;
                lblAttributeSize.Enabled = true;
            }
            else
            {
                txtAttributeSize.Enabled = false;
                lblAttributeSize.Enabled = false;
                txtAttributeSize.Text = "";
            }
        }

        /// <summary>
        /// Adds one "#new#" placeholder and refuses a second one. It clears the inputs for a fresh
        /// field and sets originalColumn to "", which sends the next save down the new-column path.
        /// Type index 0 is "text" in the order set by LoadAttributeTypes, so the size box starts
        /// enabled.
        /// </summary>
        private void btnNewAttribute_Click(object sender, System.Web.UI.ImageClickEventArgs e)
        {
            if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Modify"))
            {
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Modify");
                return;
            }

            System.Web.UI.WebControls.ListItem newAttributeListItem = null;
            int i = 0;

            for (i = 0; (i <= lstAttributes.Items.Count - 1); i++)
            {
                if (lstAttributes.Items[i].Value == "#new#")
                {
                    ShowMessage(ResMan.GetString("TemplateDesigner.ErrorCannotCreateAnotherNewAttribute"));
                    return;
                }
            }

            newAttributeListItem = new System.Web.UI.WebControls.ListItem(ResMan.GetString("TemplateDesigner.NewAttribute"), "#new#");
            lstAttributes.Items.Add(newAttributeListItem);
            lstAttributes.SelectedIndex = lstAttributes.Items.Count - 1;

            EnableFieldEditing();

            txtAttributeName.Enabled = true;
            txtAttributeName.Text = "";
            txtAttributeSize.Text = "";
            txtDefaultValue.Text = "";
            chkAllowEmpty.Checked = true;
            chkDisplayInForm.Checked = true;
            txtFieldCaption.Text = "";
            txtDescription.Text = "";
            lstAttributeType.SelectedIndex = 0;
            lstFieldType.SelectedIndex = 0;
            ViewState["originalColumn"] = "";

            FillFieldTypes();
            ShowFieldDetails();
            EnableOrDisableAttributeSize();
            ShowAdvancedOptions();
        }

        /// <summary>
        /// Deletes the selected field. A "#new#" placeholder is simply dropped by reloading the
        /// list. For a real field, primary-key and system fields (compared case-insensitively) are
        /// refused. The column is dropped first, and the XML element is removed and saved only if
        /// that drop returned no error, so the file never loses a field whose column still exists.
        /// </summary>
        private void btnDeleteAttribute_Click(object sender, System.Web.UI.ImageClickEventArgs e)
        {
            if (!Functions.IsAuthorizedPerResource("CMS.MetaDesigner", "Modify"))
            {
                Functions.RedirectToAccessDenied("CMS.MetaDesigner", "Modify");
                return;
            }

            XmlDocument xml = null;
            XmlNode field = null;

            if ((lstAttributes.SelectedValue != "#new#"))
            {
                xml = GetFormXML();
                field = xml.SelectSingleNode("/form/field[@column='" + lstAttributes.SelectedValue + "']");
                if ((field.Attributes["isPK"] != null))
                {
                    if ((field.Attributes["isPK"].Value.ToLower() == "true"))
                    {
                        lblErrorMessage.Text = ResMan.GetString("TemplateDesigner.ErrorCannotDeletePK");
                        return;
                    }
                }
                if ((field.Attributes["system"] != null))
                {
                    if ((field.Attributes["system"].Value.ToLower() == "true"))
                    {
                        lblErrorMessage.Text = ResMan.GetString("TemplateDesigner.ErrorCannotDeleteSystemField");
                        return;
                    }
                }
                string dropError = AlterTableDropColumn(lstAttributes.SelectedValue);
                if ((dropError + "") != "")
                {
                    lblErrorMessage.Text = dropError;
                    return;
                }
                xml.DocumentElement.RemoveChild(field);
                xml.Save(GetFormFilePath());
            }

            if (lstAttributes.SelectedIndex > 0)
            {
                System.Web.UI.WebControls.ListBox tmpLst = lstAttributes;
                tmpLst.SelectedIndex = tmpLst.SelectedIndex - 1;
            }

            // The list is rebuilt from the file and the field that is now selected is shown in the
            // property controls.
            LoadAttributes();
            LoadSelectedField();
        }

        /// <summary>
        /// Builds and runs ALTER TABLE ADD or ALTER COLUMN for one column. Types map as integer to
        /// int, double to float, boolean to bit, datetime to datetime, longtext to ntext, and
        /// anything else to nvarchar(size). Defaults use constraints named DEFAULT_table_column. A
        /// new column gets the constraint inline. An existing column has its constraint dropped
        /// before ALTER COLUMN and added back afterwards. The method returns null on success or the
        /// SQL error text.
        /// </summary>
        private string AlterTableColumn(ref System.Data.SqlClient.SqlConnection conn, ref System.Data.SqlClient.SqlTransaction trans, string columnName, string columnType, string columnSize, bool allowNulls, bool newColumn, string columnDefaultValue)
        {
            string tableName = null;
            string columnCommand = null;
            string constraint = null;
            bool defaultConstraint = false;
            System.Data.SqlClient.SqlCommand sqlComm = new System.Data.SqlClient.SqlCommand();
            sqlComm.Connection = conn;
            if (trans != null)
            {
                sqlComm.Transaction = trans;
            }

            tableName = GetTableName();
            if ((tableName + "") == "")
            {
                return ResMan.GetString("TemplateDesigner.ErrorTableNameNotSet");
            }

            // Example for a new text column: table T, column Title, size 200, NOT NULL, default
            // "x". The built command is ALTER TABLE [T] ADD [Title] nvarchar(200) NOT NULL
            // CONSTRAINT [DEFAULT_T_Title] DEFAULT 'x', with extra spaces between the parts.
            columnCommand = "ALTER TABLE [" + tableName + "] ";
            if ((newColumn == true))
            {
                columnCommand += " ADD ";
                defaultConstraint = true;
            }
            else
            {
                columnCommand += " ALTER COLUMN ";
            }

            columnCommand += " [" + columnName + "] ";
            string columnTypeCommand = null;
            switch (columnType)
            {
                case "integer":
                    columnTypeCommand = " int ";
                    break;
                case "double":
                    columnTypeCommand = " float ";
                    break;
                case "boolean":
                    columnTypeCommand = " bit ";
                    break;
                case "datetime":
                    columnTypeCommand = " datetime ";
                    break;
                case "longtext":
                    columnTypeCommand = " ntext ";
                    break;
                default:
                    columnTypeCommand = " nvarchar(" + columnSize + ") ";
                    break;
            }
            columnCommand += columnTypeCommand;

            // SQL Server refuses ALTER COLUMN on a column that a default constraint depends on. So
            // when the system tables show any constraint on this column, the constraint with the
            // conventional name is dropped first. Errors are swallowed, for example when the
            // constraint carries a different name. The parameters are cleared in every case so the
            // command can be reused.
            if ((newColumn == false))
            {
                //drop default constraint if exists
                try
                {
                    sqlComm.CommandText = "SELECT * FROM sysconstraints c INNER JOIN sysobjects o ON c.id = o.id INNER JOIN syscolumns co ON o.id = co.id AND c.colid = co.colid wHERE     (o.name = @tableName) AND (co.name = @columnName) ";
                    sqlComm.Parameters.Add("@tableName", SqlDbType.NVarChar).Value = tableName;
                    sqlComm.Parameters.Add("@columnName", SqlDbType.NVarChar).Value = columnName;
                    if ((sqlComm.ExecuteScalar() != null))
                    {
                        sqlComm.Parameters.Clear();
                        sqlComm.CommandText = "ALTER TABLE [" + tableName + "] " + "DROP constraint [" + "DEFAULT_" + tableName + "_" + columnName + "] ";
                        sqlComm.ExecuteNonQuery();
                    }
                }
                catch
                {
                }
                finally
                {
                    sqlComm.Parameters.Clear();
                }
            }

            // Picks the default clause. Numeric and bit defaults are unquoted literals, and dates
            // and text are quoted with single quotes doubled. A missing or blank default adds
            // DEFAULT 0, DEFAULT '12:00:00' or DEFAULT '' only for NOT NULL columns. For example,
            // a text column that allows nulls with an empty default gets no constraint.
            switch (columnType)
            {
                case "integer":
                case "double":
                case "boolean":
                    if (columnDefaultValue == null)
                    {
                        if (allowNulls == false)
                        {
                            constraint = " DEFAULT 0 ";
                        }
                    }
                    else if ((columnDefaultValue.Trim() + "") == "")
                    {
                        if (allowNulls == false)
                        {
                            constraint = " DEFAULT 0 ";
                        }
                    }
                    else
                    {
                        constraint = " DEFAULT " + columnDefaultValue.Replace("'", "''") + " ";
                    }
                    break;
                case "datetime":
                    if (columnDefaultValue == null)
                    {
                        if (allowNulls == false)
                        {
                            constraint = " DEFAULT '12:00:00' ";
                        }
                    }
                    else if ((columnDefaultValue.Trim() + "") == "")
                    {
                        if (allowNulls == false)
                        {
                            constraint = " DEFAULT '12:00:00' ";
                        }
                    }
                    else
                    {
                        constraint = " DEFAULT '" + columnDefaultValue.Replace("'", "''") + "' ";
                    }
                    break;
                default:
                    if (columnDefaultValue == null)
                    {
                        if (allowNulls == false)
                        {
                            constraint = " DEFAULT '' ";
                        }
                    }
                    else if ((!(allowNulls)) | ((columnDefaultValue + "") != ""))
                    {
                        constraint = " DEFAULT '" + columnDefaultValue.Replace("'", "''") + "' ";
                    }
                    break;
            }

            if ((allowNulls))
            {
                columnCommand += " NULL ";
            }
            else
            {
                columnCommand += " NOT NULL ";
            }

            if ((defaultConstraint) && (constraint != null))
            {
                columnCommand += "CONSTRAINT [DEFAULT_" + tableName + "_" + columnName + "] " + constraint;
            }

            //alter column only if necessary
            if ((newColumn) | ((Convert.ToString(ViewState["previousColumnType"]) != columnType)) | ((Convert.ToString(ViewState["previousColumnSize"]) != columnSize)) | (!(Convert.ToBoolean(ViewState["previousColumnNull"]) == allowNulls)))
            {
                try
                {
                    sqlComm.CommandText = columnCommand;
                    sqlComm.ExecuteNonQuery();
                    // Runs after the table change on the same connection and transaction, so the
                    // schema and queries are built from the altered table.
                    SaveXMLSchema(ref conn, ref trans);
                }
                catch (System.Exception ex)
                {
                    return ex.Message;
                }
            }

            // The default dropped above is added back with ADD CONSTRAINT ... FOR the column,
            // under the same conventional name.
            if (((!newColumn)) && (constraint != null))
            {
                try
                {
                    sqlComm.CommandText = "ALTER TABLE [" + tableName + "]" + " ADD constraint [DEFAULT_" + tableName + "_" + columnName + "] " + constraint + " for [" + columnName + "] ";
                    sqlComm.ExecuteNonQuery();
                }
                catch (System.Exception ex)
                {
                    return ex.Message;
                }
            }

            return null;
        }

        /// <summary>
        /// Renames a column with sp_rename inside the caller's transaction. The old column's
        /// default constraint is dropped first, because its name is built from the old column name.
        /// The method then rebuilds the stored schema and returns "" on success or the error text.
        /// </summary>
        private string AlterTableRenameColumn(ref System.Data.SqlClient.SqlConnection conn, ref System.Data.SqlClient.SqlTransaction trans, string oldName, string newName)
        {
            string tableName = null;
            string columnCommand = null;
            System.Data.SqlClient.SqlCommand sqlComm = new System.Data.SqlClient.SqlCommand();
            sqlComm.Connection = conn;
            if (trans != null)
            {
                sqlComm.Transaction = trans;
            }

            tableName = GetTableName();
            if ((tableName + "") == "")
            {
                return ResMan.GetString("TemplateDesigner.ErrorTableNameNotSet");
            }

            try
            {
                sqlComm.CommandText = "SELECT * FROM sysconstraints c INNER JOIN sysobjects o ON c.id = o.id INNER JOIN syscolumns co ON o.id = co.id AND c.colid = co.colid wHERE     (o.name = @tableName) AND (co.name = @columnName) ";
                sqlComm.Parameters.Add("@tableName", SqlDbType.NVarChar).Value = tableName;
                sqlComm.Parameters.Add("@columnName", SqlDbType.NVarChar).Value = oldName;
                if ((sqlComm.ExecuteScalar() != null))
                {
                    sqlComm.Parameters.Clear();
                    sqlComm.CommandText = "ALTER TABLE [" + tableName + "] " + "DROP constraint [" + "DEFAULT_" + tableName + "_" + oldName + "] ";
                    sqlComm.ExecuteNonQuery();
                }
            }
            catch
            {
            }
            finally
            {
                sqlComm.Parameters.Clear();
            }

            // sp_rename takes the qualified "[table].[old]" name and the new plain name as
            // parameters. The object type 'COLUMN' tells it to rename a column.
            columnCommand = "EXEC sp_rename @objectName, @newName, 'COLUMN'";
            try
            {
                sqlComm.Transaction = trans;
                sqlComm.CommandText = columnCommand;
                sqlComm.Parameters.Add("@objectName", SqlDbType.NVarChar).Value = "[" + tableName + "].[" + oldName + "]";
                sqlComm.Parameters.Add("@newName", SqlDbType.NVarChar).Value = newName;
                sqlComm.ExecuteNonQuery();

                SaveXMLSchema(ref conn, ref trans);
            }
            catch (System.Exception ex)
            {
                return ex.Message;
            }

            return "";
        }

        /// <summary>
        /// Drops a column through the tree provider's data connection rather than the designer's
        /// own transaction. A failure to drop the conventionally named default constraint is
        /// ignored. A failure to drop the column returns its message, and the caller then keeps the
        /// field in the XML.
        /// </summary>
        private string AlterTableDropColumn(string columnName)
        {
            string tableName = null;
            string columnCommand = null;
            Kentico.CMS.TreeEngine.TreeProvider treeObj = Functions.GetTreeProvider();
            tableName = GetTableName();
            if ((tableName + "") == "")
            {
                return ResMan.GetString("TemplateDesigner.ErrorTableNameNotSet");
            }

            columnCommand = "ALTER TABLE [" + tableName + "] DROP CONSTRAINT [DEFAULT_" + tableName + "_" + columnName + "] ";
            try
            {
                treeObj.Connection.DataConnection.ExecuteQuery(columnCommand, null, MetadataQueryTypeEnum.SQLQuery);
            }
            catch
            {
            }

            columnCommand = "ALTER TABLE [" + tableName + "] DROP COLUMN [" + columnName + "]";
            try
            {
                treeObj.Connection.DataConnection.ExecuteQuery(columnCommand, null, MetadataQueryTypeEnum.SQLQuery);
                // The schema rebuild reuses the tree provider's native SqlConnection with no
                // transaction, so its read runs straight after the drop.
                SqlConnection cn = (SqlConnection)treeObj.Connection.DataConnection.NativeConnection;
                SqlTransaction trans = null;
                SaveXMLSchema(ref cn, ref trans);
            }
            catch (System.Exception ex)
            {
                return ex.Message;
            }

            return "";
        }

        /// <summary>
        /// Stores the table's current shape as the class's XML schema and regenerates its basic
        /// queries. FillSchema on a one-row query reads column metadata into a DataSet table named
        /// after the class. The select, insert, update and delete queries are always regenerated.
        /// The select-by-path and search-tree queries are regenerated only when the class setting
        /// systemclass is not "true".
        /// </summary>
        private void SaveXMLSchema(ref System.Data.SqlClient.SqlConnection cn, ref System.Data.SqlClient.SqlTransaction trans)
        {
            bool systemClass = false;
            string tableName = null;
            string className = null;

            System.Data.SqlClient.SqlCommand sqlComm = new System.Data.SqlClient.SqlCommand();
            sqlComm.Connection = cn;
            if (trans != null)
            {
                sqlComm.Transaction = trans;
            }

            tableName = GetTableName();
            className = GetClassName();
            systemClass = (MetadataProvider.GetSettingsValue(className, "systemclass") == "true");

            // ORDER BY 1 orders by the first column. FillSchema with SchemaType.Source takes the
            // column definitions from this query.
            sqlComm.CommandText = "select top 1 * from " + tableName + " order by 1 ";
            System.Data.SqlClient.SqlDataAdapter da = new System.Data.SqlClient.SqlDataAdapter(sqlComm);
            DataSet ds = new DataSet();
            da.FillSchema(ds, SchemaType.Source, className);

            // DataSet.GetXmlSchema returns a string whose XML declaration says utf-16. The label
            // is switched to utf-8 before the schema is stored.
            MetadataProvider.SetXMLSchema(className, Strings.Replace(ds.GetXmlSchema() + "", "utf-16", "utf-8", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary));

            MetadataQuery query = null;
            query = QueryGenerator.GetQuery(className, BasicQueriesEnum.SelectQuery);
            MetadataProvider.SetQuery(className + ".select", query);
            query = QueryGenerator.GetQuery(className, BasicQueriesEnum.InsertQuery);
            MetadataProvider.SetQuery(className + ".insert", query);
            query = QueryGenerator.GetQuery(className, BasicQueriesEnum.UpdateQuery);
            MetadataProvider.SetQuery(className + ".update", query);
            query = QueryGenerator.GetQuery(className, BasicQueriesEnum.DeleteQuery);
            MetadataProvider.SetQuery(className + ".delete", query);
            if (systemClass == false)
            {
                query = QueryGenerator.GetQuery(className, BasicQueriesEnum.SelectByPathQuery);
                MetadataProvider.SetQuery(className + ".selectbypath", query);
                query = QueryGenerator.GetQuery(className, BasicQueriesEnum.SearchTreeQuery);
                MetadataProvider.SetQuery(className + ".searchtree", query);
            }
        }

        /// <summary>
        /// Reads the class's tablename setting. Callers treat an empty result as a configuration
        /// error and stop before building any SQL.
        /// </summary>
        private string GetTableName()
        {
            return MetadataProvider.GetSettingsValue(GetClassName(), "tablename");
        }

        /// <summary>
        /// Rebuilds the field type choices for the current column type. "label" is always first,
        /// and each type adds its own editors. An unknown or empty column type leaves only "label".
        /// </summary>
        private void FillFieldTypes()
        {
            lstFieldType.Items.Clear();
            lstFieldType.Items.Add(new System.Web.UI.WebControls.ListItem(ResMan.GetString("TemplateDesigner.FieldTypes.Label"), "label"));

            switch (lstAttributeType.SelectedValue)
            {
                case "text":
                    lstFieldType.Items.Add(new System.Web.UI.WebControls.ListItem(ResMan.GetString("TemplateDesigner.FieldTypes.TextBox"), "textbox"));
                    lstFieldType.Items.Add(new System.Web.UI.WebControls.ListItem(ResMan.GetString("TemplateDesigner.FieldTypes.DropDownList"), "dropdownlist"));
                    lstFieldType.Items.Add(new System.Web.UI.WebControls.ListItem(ResMan.GetString("TemplateDesigner.FieldTypes.RadioButtons"), "radiobuttons"));
                    lstFieldType.Items.Add(new System.Web.UI.WebControls.ListItem(ResMan.GetString("TemplateDesigner.FieldTypes.MultipleChoice"), "multiplechoice"));
                    lstFieldType.Items.Add(new System.Web.UI.WebControls.ListItem(ResMan.GetString("TemplateDesigner.FieldTypes.ImagePath"), "imagepath"));
                    lstFieldType.Items.Add(new System.Web.UI.WebControls.ListItem(ResMan.GetString("TemplateDesigner.FieldTypes.FilePath"), "filepath"));
                    lstFieldType.Items.Add(new System.Web.UI.WebControls.ListItem(ResMan.GetString("TemplateDesigner.FieldTypes.UserControl"), "usercontrol"));
                    lstFieldType.Items.Add(new System.Web.UI.WebControls.ListItem(ResMan.GetString("TemplateDesigner.FieldTypes.Upload"), "upload"));

                    break;
                case "longtext":
                    lstFieldType.Items.Add(new System.Web.UI.WebControls.ListItem(ResMan.GetString("TemplateDesigner.FieldTypes.TextArea"), "textarea"));
                    lstFieldType.Items.Add(new System.Web.UI.WebControls.ListItem(ResMan.GetString("TemplateDesigner.FieldTypes.HTMLArea"), "htmlarea"));
                    lstFieldType.Items.Add(new System.Web.UI.WebControls.ListItem(ResMan.GetString("TemplateDesigner.FieldTypes.UserControl"), "usercontrol"));
                    break;
                case "integer":
                    lstFieldType.Items.Add(new System.Web.UI.WebControls.ListItem(ResMan.GetString("TemplateDesigner.FieldTypes.TextBox"), "textbox"));
                    lstFieldType.Items.Add(new System.Web.UI.WebControls.ListItem(ResMan.GetString("TemplateDesigner.FieldTypes.DropDownList"), "dropdownlist"));
                    lstFieldType.Items.Add(new System.Web.UI.WebControls.ListItem(ResMan.GetString("TemplateDesigner.FieldTypes.RadioButtons"), "radiobuttons"));
                    lstFieldType.Items.Add(new System.Web.UI.WebControls.ListItem(ResMan.GetString("TemplateDesigner.FieldTypes.UserControl"), "usercontrol"));
                    break;
                case "double":
                    lstFieldType.Items.Add(new System.Web.UI.WebControls.ListItem(ResMan.GetString("TemplateDesigner.FieldTypes.TextBox"), "textbox"));
                    lstFieldType.Items.Add(new System.Web.UI.WebControls.ListItem(ResMan.GetString("TemplateDesigner.FieldTypes.DropDownList"), "dropdownlist"));
                    lstFieldType.Items.Add(new System.Web.UI.WebControls.ListItem(ResMan.GetString("TemplateDesigner.FieldTypes.RadioButtons"), "radiobuttons"));
                    lstFieldType.Items.Add(new System.Web.UI.WebControls.ListItem(ResMan.GetString("TemplateDesigner.FieldTypes.UserControl"), "usercontrol"));
                    break;
                case "datetime":
                    lstFieldType.Items.Add(new System.Web.UI.WebControls.ListItem(ResMan.GetString("TemplateDesigner.FieldTypes.Calendar"), "calendar"));
                    lstFieldType.Items.Add(new System.Web.UI.WebControls.ListItem(ResMan.GetString("TemplateDesigner.FieldTypes.DropDownList"), "dropdownlist"));
                    lstFieldType.Items.Add(new System.Web.UI.WebControls.ListItem(ResMan.GetString("TemplateDesigner.FieldTypes.RadioButtons"), "radiobuttons"));
                    lstFieldType.Items.Add(new System.Web.UI.WebControls.ListItem(ResMan.GetString("TemplateDesigner.FieldTypes.UserControl"), "usercontrol"));
                    break;
                case "boolean":
                    lstFieldType.Items.Add(new System.Web.UI.WebControls.ListItem(ResMan.GetString("TemplateDesigner.FieldTypes.CheckBox"), "checkbox"));
                    lstFieldType.Items.Add(new System.Web.UI.WebControls.ListItem(ResMan.GetString("TemplateDesigner.FieldTypes.DropDownList"), "dropdownlist"));
                    lstFieldType.Items.Add(new System.Web.UI.WebControls.ListItem(ResMan.GetString("TemplateDesigner.FieldTypes.RadioButtons"), "radiobuttons"));
                    lstFieldType.Items.Add(new System.Web.UI.WebControls.ListItem(ResMan.GetString("TemplateDesigner.FieldTypes.UserControl"), "usercontrol"));
                    break;
            }
        }

        /// <summary>
        /// Emits an alert script into the literal, which Page_Load clears on the next request, so
        /// the alert shows once. Single quotes are escaped with a backslash to keep the message
        /// inside the JavaScript string, so "it's" becomes it\'s.
        /// </summary>
        private void ShowMessage(string message)
        {
            ltlScript.Text = "<script language=\"javascript\"> alert('" + Strings.Replace(message, "'", "\\'", 1, -1, CompareMethod.Binary) + "'); </script>";
        }

        /// <summary>
        /// Changing the field type only swaps the visible settings panel. The column type, and so
        /// the size rule, stays the same.
        /// </summary>
        private void lstFieldType_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            EnableOrDisableAttributeSize();
            ShowAdvancedOptions();
        }

        /// <summary>
        /// Hides every settings panel and then shows the one matching the field type. Types without
        /// advanced settings, such as label, textbox or checkbox, show none.
        /// </summary>
        private void ShowAdvancedOptions()
        {
            pnlCalendarSettings.Visible = false;
            pnlDropDownListSettings.Visible = false;
            pnlHTMLAreaSettings.Visible = false;
            pnlTextAreaSettings.Visible = false;
            pnlUserControlSettings.Visible = false;
            pnlMultipleChoice.Visible = false;

            switch (lstFieldType.SelectedValue.ToLower())
            {
                case "textarea":
                    pnlTextAreaSettings.Visible = true;
                    break;
                case "htmlarea":
                    pnlHTMLAreaSettings.Visible = true;
                    break;
                case "dropdownlist":
                case "radiobuttons":
                    pnlDropDownListSettings.Visible = true;
                    break;
                case "calendar":
                    pnlCalendarSettings.Visible = true;
                    break;
                case "usercontrol":
                    pnlUserControlSettings.Visible = true;
                    break;
                case "multiplechoice":
                    pnlMultipleChoice.Visible = true;
                    break;
            }
        }

        /// <summary>
        /// Checks the advanced settings of the current field type. It returns null when all pass,
        /// or the messages joined together. Cols, rows, width and height only need to pass
        /// IsNumeric. The two size boxes must also parse as an int above 0, so "12.5" passes
        /// IsNumeric but fails TryParse and is reported as not a number.
        /// </summary>
        private string ValidateAdvancedOptions()
        {
            string errorString = null;

            switch (lstFieldType.SelectedValue.ToLower())
            {
                case "textarea":
                    if ((txtTextAreaCols.Text.Trim() + "") != "")
                    {
                        if (!Information.IsNumeric(txtTextAreaCols.Text))
                        {
                            errorString += ResMan.GetString("TemplateDesigner.ErrorTextAreaColsNotNumber");
                        }
                    }
                    if ((txtTextAreaRows.Text.Trim() + "") != "")
                    {
                        if (!Information.IsNumeric(txtTextAreaRows.Text))
                        {
                            errorString += ResMan.GetString("TemplateDesigner.ErrorTextAreaRowsNotNumber");
                        }
                    }
                    if ((txtTextAreaSize.Text.Trim() + "") != "")
                    {
                        int textAreaSize;
                        if (!Information.IsNumeric(txtTextAreaSize.Text) || !int.TryParse(txtTextAreaSize.Text, out textAreaSize))
                        {
                            errorString += ResMan.GetString("TemplateDesigner.ErrorTextAreaSizeNotNumber");
                        }
                        else
                        {
                            if (textAreaSize <= 0)
                            {
                                errorString += ResMan.GetString("TemplateDesigner.ErrorTextAreaSizeLessThanZero");
                            }
                        }
                    }
                    break;
                case "htmlarea":
                    if ((txtHTMLAreaHeight.Text.Trim() + "") != "")
                    {
                        if (!Information.IsNumeric(txtHTMLAreaHeight.Text))
                        {
                            errorString += ResMan.GetString("TemplateDesigner.ErrorHTMLAreaHeightNotNumber");
                        }
                    }
                    if ((txtHTMLAreaWidth.Text.Trim() + "") != "")
                    {
                        if (!Information.IsNumeric(txtHTMLAreaWidth.Text))
                        {
                            errorString += ResMan.GetString("TemplateDesigner.ErrorHTMLAreaWidthNotNumber");
                        }
                    }
                    if ((txtHTMLAreaSize.Text.Trim() + "") != "")
                    {
                        int htmlAreaSize;
                        if (!Information.IsNumeric(txtHTMLAreaSize.Text) || !int.TryParse(txtHTMLAreaSize.Text, out htmlAreaSize))
                        {
                            errorString += ResMan.GetString("TemplateDesigner.ErrorHTMLAreaSizeNotNumber");
                        }
                        else
                        {
                            if (htmlAreaSize <= 0)
                            {
                                errorString += ResMan.GetString("TemplateDesigner.ErrorHTMLAreaSizeLessThanZero");
                            }
                        }
                    }
                    break;
                case "dropdownlist":
                case "radiobuttons":
                    if (radDropDownListSQL.Checked)
                    {
                        if ((txtDropDownListOptions.Text.Trim() + "") == "")
                        {
                            errorString += ResMan.GetString("TemplateDesigner.ErrorDropDownListQueryEmpty");
                        }
                    }
                    if (radDropDownListOptions.Checked)
                    {
                        if ((txtDropDownListOptions.Text.Trim() + "") == "")
                        {
                            errorString += ResMan.GetString("TemplateDesigner.ErrorDropDownListOptionsEmpty");
                        }
                        else
                        {
                            int i = 0;
                            // Splitting on LF and CR separately turns each CRLF into an empty
                            // entry, which the trim test skips. Each non-blank line must contain
                            // exactly one ';', so "1;Yes" passes while "Yes" and "1;Yes;x" are
                            // rejected.
                            string[] lines = txtDropDownListOptions.Text.Split(Strings.Chr(10), Strings.Chr(13));
                            for (i = 0; i <= lines.GetUpperBound(0); i++)
                            {
                                if (((Strings.Trim(lines[i] + "")) + "") != "")
                                {
                                    if (lines[i].Split(';').Length != 2)
                                    {
                                        errorString += ResMan.GetString("TemplateDesigner.ErrorDropDownListOptionsInvalidFormat");
                                    }
                                }
                            }
                        }
                    }

                    // The panel is made visible again here so that, when validation fails, the
                    // options stay on screen next to the error.
                    pnlDropDownListSettings.Visible = true;
                    break;
                case "multiplechoice":
                    if (radMultipleChoiceSQL.Checked)
                    {
                        if ((txtMultipleChoiceOptions.Text.Trim() + "") == "")
                        {
                            errorString += ResMan.GetString("TemplateDesigner.ErrorMultipleChoiceQueryEmpty");
                        }
                    }
                    if (radMultipleChoiceOptions.Checked)
                    {
                        if ((txtMultipleChoiceOptions.Text.Trim() + "") == "")
                        {
                            errorString += ResMan.GetString("TemplateDesigner.ErrorMultipleChoiceOptionsEmpty");
                        }
                        else
                        {
                            int i = 0;
                            string[] lines = txtMultipleChoiceOptions.Text.Split(Strings.Chr(10), Strings.Chr(13));
                            for (i = 0; i <= lines.GetUpperBound(0); i++)
                            {
                                if (((Strings.Trim(lines[i] + "")) + "") != "")
                                {
                                    if (lines[i].Split(';').Length != 2)
                                    {
                                        errorString += ResMan.GetString("TemplateDesigner.ErrorMultipleChoiceOptionsInvalidFormat");
                                    }
                                }
                            }
                        }
                    }

                    pnlMultipleChoice.Visible = true;
                    break;
                // Only an empty name is rejected. The name is not checked any further.
                case "usercontrol":
                    if ((txtUserControlSettingsName.Text.Trim() + "") == "")
                    {
                        errorString += ResMan.GetString("TemplateDesigner.ErrorUserControlNameEmpty");
                    }
                    break;
            }

            return errorString;
        }

        /// <summary>
        /// Adds the six column types once. The order matters because btnNewAttribute_Click selects
        /// index 0 and so relies on "text" being first.
        /// </summary>
        private void LoadAttributeTypes()
        {
            if ((lstAttributeType.Items.Count > 0))
            {
                return;
            }

            lstAttributeType.Items.Add(new System.Web.UI.WebControls.ListItem(ResMan.GetString("TemplateDesigner.AttributTypes.Text"), "text"));
            lstAttributeType.Items.Add(new System.Web.UI.WebControls.ListItem(ResMan.GetString("TemplateDesigner.AttributTypes.LongText"), "longtext"));
            lstAttributeType.Items.Add(new System.Web.UI.WebControls.ListItem(ResMan.GetString("TemplateDesigner.AttributTypes.Integer"), "integer"));
            lstAttributeType.Items.Add(new System.Web.UI.WebControls.ListItem(ResMan.GetString("TemplateDesigner.AttributTypes.Double"), "double"));
            lstAttributeType.Items.Add(new System.Web.UI.WebControls.ListItem(ResMan.GetString("TemplateDesigner.AttributTypes.DateAndTime"), "datetime"));
            lstAttributeType.Items.Add(new System.Web.UI.WebControls.ListItem(ResMan.GetString("TemplateDesigner.AttributTypes.Boolean"), "boolean"));
        }
    }
}
