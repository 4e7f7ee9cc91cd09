using System;
using System.Data;
using System.ComponentModel;
using System.Configuration;
using System.IO;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.Xml;
using FreeTextBoxControls;

using Microsoft.VisualBasic;

namespace Kentico.CMS.Form
{
    /// <summary>
    /// Specifies form mode.
    /// </summary>
    public enum FormModeEnum
    {
        /// <summary>
        /// Insert mode.
        /// </summary>
        Insert = 0,
        /// <summary>
        /// Update mode.
        /// </summary>
        Update = 1
    }

    /// <summary>
    /// Displays a form for editing or inserting data in a database table.
    /// </summary>
    public class DataForm : WebControl, INamingContainer
    {
        #region "Private variables"

        private Kentico.CMS.Form.BasicForm mBasicForm = null;
        private Kentico.CMS.DataEngine.GeneralConnection mGeneralConnection = null;

        /// <summary>
        /// A handler for the control OnBeforeDataLoad event.
        /// </summary>
        public delegate void OnBeforeDataLoadEventHandler();
        /// <summary>
        /// A handler for the control OnAfterDataLoad event.
        /// </summary>
        public delegate void OnAfterDataLoadEventHandler();
        /// <summary>
        /// A handler for the control OnBeforeValidate event.
        /// </summary>
        public delegate void OnBeforeValidateEventHandler();
        /// <summary>
        /// A handler for the control OnAfterValidate event.
        /// </summary>
        public delegate void OnAfterValidateEventHandler();
        /// <summary>
        /// A handler for the control OnBeforeSave event.
        /// </summary>
        public delegate void OnBeforeSaveEventHandler();
        /// <summary>
        /// A handler for the control OnAfterSave event.
        /// </summary>
        public delegate void OnAfterSaveEventHandler();
        /// <summary>
        /// A handler for the control OnSaveFailed event.
        /// </summary>
        public delegate void OnSaveFailedEventHandler();
        /// <summary>
        /// A handler for the control OnValidationFailed event.
        /// </summary>
        public delegate void OnValidationFailedEventHandler();

        /// <summary>
        /// Occurs before data are loaded into the form.
        /// </summary>
        public event OnBeforeDataLoadEventHandler OnBeforeDataLoad = null;
        /// <summary>
        /// Occurs after data are loaded into the form.
        /// </summary>
        public event OnAfterDataLoadEventHandler OnAfterDataLoad = null;
        /// <summary>
        /// Occurs before data are validated.
        /// </summary>
        public event OnBeforeValidateEventHandler OnBeforeValidate = null;
        /// <summary>
        /// Occurs after data are validated.
        /// </summary>
        public event OnAfterValidateEventHandler OnAfterValidate = null;
        /// <summary>
        /// Occurs before data are saved to the database.
        /// </summary>
        public event OnBeforeSaveEventHandler OnBeforeSave = null;
        /// <summary>
        /// Occurs after data are successfully saved to the database.
        /// </summary>
        public event OnAfterSaveEventHandler OnAfterSave = null;
        /// <summary>
        /// Occurs when data are not saved successfully to the database.
        /// </summary>
        public event OnSaveFailedEventHandler OnSaveFailed = null;
        /// <summary>
        /// Occurs when data are not successfully validated.
        /// </summary>
        public event OnValidationFailedEventHandler OnValidationFailed = null;

        #endregion

        #region "Properties"

        /// <summary>
        /// Gets or sets the BasicForm control.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(false)]
        public BasicForm BasicForm
        {
            get
            {
                return this.mBasicForm;
            }
            set
            {
                this.mBasicForm = value;
            }
        }


        /// <summary>
        /// Determines whether form values have to be cleared after successful saving of the content.
        /// </summary>
        [Category("Behavior"), Description("Determines whether form values have to be cleared after successful saving of the content.")]
        public bool ClearAfterSave
        {
            get
            {
                // A missing value converts to false, so values are kept by default.
                return Convert.ToBoolean(ViewState["ClearAfterSave"]);
            }
            set
            {
                ViewState["ClearAfterSave"] = value;
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether the control is 
        /// enabled.
        /// </summary>
        [Category("Behavior"), Description("Gets or sets a value indicating whether the control is enabled.")]
        public override bool Enabled
        {
            get
            {
                return base.Enabled;
            }
            set
            {
                base.Enabled = value;
                // The child form may not exist yet; CreateChildControls copies this value to it
                // when it is created.
                if (mBasicForm != null)
                {
                    mBasicForm.Enabled = value;
                }
            }
        }

        /// <summary>
        /// Gets or sets the form mode (Insert, Update).
        /// </summary>
        [Category("Behavior"), Description("Form mode - insert or update.")]
        public FormModeEnum FormMode
        {
            get
            {
                // The default of Insert is stored in view state on first read so later reads
                // return the same value.
                if (ViewState["FormMode"] == null)
                {
                    ViewState["FormMode"] = FormModeEnum.Insert;
                }
                return (FormModeEnum)ViewState["FormMode"];
            }
            set
            {
                ViewState["FormMode"] = value;
            }
        }

        /// <summary>
        /// Gets or sets the form CMS item name.
        /// </summary>
        [Category("Data"), Description("Form name in form application.class.form.")]
        public string FormName
        {
            get
            {
                return Convert.ToString(ViewState["FormName"]);
            }
            set
            {
                ViewState["FormName"] = value;
            }
        }


        /// <summary>
        /// Gets or sets the virtual path to the editor support folder.
        /// </summary>
        [Category("Behavior"), Description("Virtual path to the WYSIWYG editor support folder.")]
        public string FreeTextBoxSupportFolder
        {
            get
            {
                // The empty string is added so this getter never returns null.
                return Convert.ToString(ViewState["FreeTextBoxSupportFolder"]) + "";
            }
            set
            {
                ViewState["FreeTextBoxSupportFolder"] = value;
            }
        }


        /// <summary>
        /// Gets or sets the general connection object.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(false)]
        public Kentico.CMS.DataEngine.GeneralConnection GeneralConnection
        {
            get
            {
                // A default connection is created on first use. A connection assigned before
                // CreateChildControls runs is the one passed to BasicForm.
                if (this.mGeneralConnection == null)
                {
                    this.mGeneralConnection = new Kentico.CMS.DataEngine.GeneralConnection();
                }
                return this.mGeneralConnection;
            }
            set
            {
                this.mGeneralConnection = value;
            }
        }


        /// <summary>
        /// Gets or sets the ID of the edited record.
        /// </summary>
        [Category("Data"), Description("ID value of the edited record. When value is greater than zero, FormMode is switched to update mode.")]
        public int ItemID
        {
            get
            {
                // A missing value converts to 0, which keeps the form in its current mode.
                return Convert.ToInt32(ViewState["ItemID"]);
            }
            set
            {
                ViewState["ItemID"] = value;
            }
        }

        /// <summary>
        /// Gets the key of the tag that should be used within the output - for this control it depends on the web.config settings
        /// </summary>
        protected override HtmlTextWriterTag TagKey
        {
            get
            {
                // The wrapper element is a div only when CMSControlElement is "div", ignoring case
                // and surrounding spaces. A missing setting or any other value gives a span.
                if ((ConfigurationManager.AppSettings["CMSControlElement"] != null) && (ConfigurationManager.AppSettings["CMSControlElement"].ToLower().Trim() == "div"))
                {
                    return HtmlTextWriterTag.Div;
                }
                else
                {
                    return HtmlTextWriterTag.Span;
                }
            }
        }

        #endregion

        #region "Public and private methods"

        /// <summary>
        /// Returns a DataRow with column names loaded according to the form and empty values added to all columns.
        /// If no form is found NULL is returned.
        /// </summary>
        private DataRow GetEmptyDataRow()
        {
            DataSet dsXmlSchema = new DataSet();
            Page currentPage = Page;
            // FormName needs at least two dot-separated parts here. For "a.b" the schema is read
            // from CMSMetadataFolder/a/b/schema.config.
            string xmlSchemaPath = currentPage.MapPath(ConfigurationManager.AppSettings["CMSMetadataFolder"] + "/" + FormName.Split('.')[0] + "/" + FormName.Split('.')[1] + "/schema.config");
            if (File.Exists(xmlSchemaPath))
            {
                dsXmlSchema.ReadXmlSchema(xmlSchemaPath);

                int i = 0;
                // One slot per column, in column order, so the array can be passed straight to
                // Rows.Add.
                object[] arrEmptyColumns = new object[dsXmlSchema.Tables[0].Columns.Count - 1 + 1];
                for (i = 0; i <= dsXmlSchema.Tables[0].Columns.Count - 1; i++)
                {
                    DataColumn column = dsXmlSchema.Tables[0].Columns[i];

                    // Nullable columns stay null. Defaults and type-based empty values are only
                    // used for columns that must have a value.
                    if (column.AllowDBNull)
                    {
                        arrEmptyColumns[i] = null;
                    }
                    else if ((column.DefaultValue != null) && !(column.DefaultValue is System.DBNull))
                    {
                        arrEmptyColumns[i] = column.DefaultValue;
                    }
                    else
                    {
                        // Non-nullable columns of a type not listed here keep null in the array.
                        switch (Type.GetTypeCode(column.DataType))
                        {
                            case TypeCode.Boolean:
                                arrEmptyColumns[i] = false;
                                break;
                            case TypeCode.Byte:
                                arrEmptyColumns[i] = 0;
                                break;
                            case TypeCode.Char:
                                arrEmptyColumns[i] = Char.MinValue;
                                break;
                            case TypeCode.DateTime:
                                // A required date column starts at the current date and time
                                // instead of a fixed empty value.
                                arrEmptyColumns[i] = DateAndTime.Now;
                                break;
                            case TypeCode.Decimal:
                                arrEmptyColumns[i] = Convert.ToDecimal(0);
                                break;
                            case TypeCode.Double:
                                arrEmptyColumns[i] = Convert.ToDouble(0);
                                break;
                            case TypeCode.Int16:
                                arrEmptyColumns[i] = Convert.ToInt16(0);
                                break;
                            case TypeCode.Int32:
                                arrEmptyColumns[i] = Convert.ToInt32(0);
                                break;
                            case TypeCode.Int64:
                                arrEmptyColumns[i] = Convert.ToInt64(0);
                                break;
                            case TypeCode.Single:
                                arrEmptyColumns[i] = Convert.ToSingle(0);
                                break;
                            case TypeCode.String:
                                arrEmptyColumns[i] = "";
                                break;
                        }
                    }
                }

                dsXmlSchema.Tables[0].Rows.Add(arrEmptyColumns);
                // The schema-only data set has no rows before the Add call, so the new row is
                // always at index 0.
                return dsXmlSchema.Tables[0].Rows[0];
            }

            return null;
        }

        /// <summary>
        /// Generates the page controls when the web part is loaded.
        /// </summary>
        protected override void CreateChildControls()
        {
            DataRow editedRow = null;
            XmlDocument formXmlDef = new XmlDocument();
            Page currentPage = Page;
            // FormName must hold at least three dot-separated parts; fewer makes the split indexes
            // throw IndexOutOfRangeException. For "a.b.c" the path is
            // CMSMetadataFolder/a/b/forms/c.config.
            string formNodePath = currentPage.MapPath(ConfigurationManager.AppSettings["CMSMetadataFolder"] + "/" + FormName.Split('.')[0] + "/" + FormName.Split('.')[1] + "/forms/" + FormName.Split('.')[2] + ".config");
            if (!(File.Exists(formNodePath)))
            {
                // When the form definition file is missing, no child controls are created, so the
                // error label and BasicForm do not exist and no load events are raised.
                return;
            }

            // A positive ItemID always forces update mode, whatever FormMode was set to. ItemID
            // zero or negative leaves the stored mode, which defaults to Insert.
            if (ItemID > 0)
            {
                FormMode = FormModeEnum.Update;
            }

            // Raise OnBeforeDataLoad event
            if (OnBeforeDataLoad != null)
            {
                // Raised before the form XML and the data row are loaded, so handlers can still
                // change FormMode, ItemID or GeneralConnection and have the change take effect.
                OnBeforeDataLoad();
            }

            // Load the XML
            formXmlDef.Load(formNodePath);

            switch (FormMode)
            {
                case FormModeEnum.Insert:
                    // This can return null when schema.config is missing; BasicForm then receives
                    // a null row.
                    editedRow = GetEmptyDataRow();
                    break;

                case FormModeEnum.Update:
                    Kentico.CMS.DataEngine.DataClass dataClass = new Kentico.CMS.DataEngine.DataClass(FormName.Split('.')[0] + "." + FormName.Split('.')[1], ItemID, GeneralConnection);
                    if (!dataClass.IsEmpty())
                    {
                        editedRow = dataClass.DataRow;
                    }
                    else
                    {
                        // In update mode a missing record aborts control creation with an
                        // exception instead of showing an empty form.
                        throw new Exception("Form content which is intended to update does not exist.");
                    }
                    break;
            }

            // load the BasicForm
            mBasicForm = new BasicForm(editedRow);
            // The child form takes its settings from this control at creation time; later changes
            // to Enabled are passed on by the Enabled setter.
            mBasicForm.Enabled = Enabled;
            mBasicForm.IsInsertMode = (FormMode == Kentico.CMS.Form.FormModeEnum.Insert);
            mBasicForm.FreeTextBoxSupportFolder = FreeTextBoxSupportFolder;
            mBasicForm.GeneralConnection = GeneralConnection;
            mBasicForm.FormXML = formXmlDef.OuterXml;

            // Create the label for error message
            Label lblErrorLabel = new Label();
            lblErrorLabel.ID = "lblErrorLabel";
            lblErrorLabel.CssClass = "EditingFormErrorLabel";
            lblErrorLabel.Text = "";

            // Register event handlers
            mBasicForm.OnAfterSave += new BasicForm.OnAfterSaveEventHandler(SaveDataToDB);
            mBasicForm.OnBeforeValidate += new BasicForm.OnBeforeValidateEventHandler(InvokeOnBeforeValidateEvent);
            mBasicForm.OnAfterValidate += new BasicForm.OnAfterValidateEventHandler(InvokeOnAfterValidateEvent);
            mBasicForm.OnValidationFailed += new BasicForm.OnValidationFailedEventHandler(InvokeOnValidationFailedEvent);

            // Add the controls
            Controls.Add(lblErrorLabel);
            Controls.Add(mBasicForm);

            // Raise OnAfterDataLoad event
            if (OnAfterDataLoad != null)
            {
                OnAfterDataLoad();
            }
        }

        /// <summary>
        /// Invokes the OnBeforeValidateEvent handler if was defined.
        /// </summary>
        protected void InvokeOnBeforeValidateEvent()
        {
            if (OnBeforeValidate != null)
            {
                OnBeforeValidate();
            }
        }

        /// <summary>
        /// Invokes the AfterValidateEvent handler if was defined.
        /// </summary>
        protected void InvokeOnAfterValidateEvent()
        {
            if (OnAfterValidate != null)
            {
                OnAfterValidate();
            }
        }

        /// <summary>
        /// Invoke the OnValidationFailedEvent handler if was defined.
        /// </summary>
        protected void InvokeOnValidationFailedEvent()
        {
            // Show the validation failed message
            Label lblErrorLabel = (Label)this.FindControl("lblErrorLabel");
            // The label is missing when the form definition file was not found.
            if (lblErrorLabel != null)
            {
                lblErrorLabel.Text = ResMan.GetString("DataForm.ErrorValidationError");
            }

            if (OnValidationFailed != null)
            {
                OnValidationFailed();
            }
        }

        /// <summary>
        /// Hide the output of the component completely if displayed in Visual Studio .NET design mode.
        /// </summary>
        /// <param name="output">HTML writer.</param>
        protected override void Render(HtmlTextWriter output)
        {
            // Context is null in the designer, so only a placeholder text is written there.
            if (Context == null)
            {
                output.Write("DataForm Control");
                return;
            }

            base.Render(output);
        }

        /// <summary>
        /// Saves the data to the database.
        /// </summary>
        protected void SaveDataToDB()
        {
            Label lblErrorLabel = (Label)this.FindControl("lblErrorLabel");

            // This assumes the error label exists. SaveDataToDB is only wired up after
            // CreateChildControls has added the label.
            lblErrorLabel.Text = "";

            // Raise OnBeforeSave event
            if (OnBeforeSave != null)
            {
                // Raised outside the try block, so an exception thrown by a handler is not shown
                // in the error label and does not raise OnSaveFailed.
                OnBeforeSave();
            }

            // Save the data
            try
            {
                string strClassName = FormName.Split('.')[0] + "." + FormName.Split('.')[1];

                // Get the proper connection
                Kentico.CMS.DataEngine.GeneralConnection connection = GeneralConnection;

                Kentico.CMS.DataEngine.DataClass dataClass = null;

                switch (FormMode)
                {
                    case FormModeEnum.Insert:
                        // Insert mode always creates a new record, even when ItemID is set but
                        // FormMode was changed back to Insert after CreateChildControls.
                        dataClass = new Kentico.CMS.DataEngine.DataClass(strClassName, connection);
                        break;

                    case FormModeEnum.Update:
                        dataClass = new Kentico.CMS.DataEngine.DataClass(strClassName, ItemID, connection);
                        // The record is checked again at save time because it may have been
                        // deleted after the form was loaded.
                        if (dataClass.IsEmpty())
                        {
                            throw new Exception("Form content which is intended to update does not exist.");
                        }
                        break;
                }

                // Get all the data from the form
                foreach (DataColumn column in mBasicForm.DataRow.Table.Columns)
                {
                    dataClass.SetValue(column.ColumnName, mBasicForm.DataRow[column.ColumnName]);
                }

                // Save the data
                if (FormMode == FormModeEnum.Insert)
                {
                    dataClass.Insert();
                }
                else
                {
                    dataClass.Update();
                }

                // Load edited data if not cleared
                if (!ClearAfterSave)
                {
                    // Putting the saved row back into the form keeps it showing values the data
                    // layer changed during the save.
                    this.BasicForm.DataRow = dataClass.DataRow;
                }

                if (OnAfterSave != null)
                {
                    // Raised before the controls are rebuilt, so handlers still see the saved row
                    // through BasicForm.
                    OnAfterSave();
                }

                // Clear controls
                if (ClearAfterSave)
                {
                    // Clearing and rebuilding creates a new BasicForm with an empty row in insert
                    // mode. The new form is bound to the same handlers, and OnBeforeDataLoad and
                    // OnAfterDataLoad are raised again. In update mode the record is reloaded from
                    // the database instead.
                    Controls.Clear();
                    CreateChildControls();
                }
                else if (FormMode == FormModeEnum.Insert)
                {
                    // The inserted record stays in the form, so the next save updates it
                    ItemID = Convert.ToInt32(dataClass.DataRow[0]);
                    FormMode = FormModeEnum.Update;
                }
            }
            catch (Exception ex)
            {
                // The label reference was taken before the save, so after a failed rebuild the
                // message is written to the old label.
                lblErrorLabel.Text = ResMan.GetString("DataForm.ErrorDuringSave") + " " + ex.Message;
                if (OnSaveFailed != null)
                {
                    // Raised for any exception thrown in the try block, including ones thrown by
                    // OnAfterSave handlers and by the rebuild of the controls.
                    OnSaveFailed();
                }
            }
        }

        #endregion
    }
}
