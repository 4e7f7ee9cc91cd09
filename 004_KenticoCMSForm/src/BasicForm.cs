/*
 * Renders an editing form as an HTML table from an XML definition kept in ViewState, and copies
 * the posted control values back into a DataRow. LoadData walks each /form/field node whose
 * visible attribute is 'true'. For each one it creates an input control by fieldtype, using the
 * column name as the control ID and adding a paired '_ErrorLabel', and fills it from the row or,
 * in insert mode, from defaultvalue. SaveData finds the same controls by ID, validates them,
 * writes them into the row through SetDataRow and may redirect. CreateChildControls runs LoadData
 * and wires btnOK to SaveDataClick, so a postback rebuilds the controls before the click saves
 * them, and handlers can halt either pass by setting StopProcessing.
 */
using System;
using System.ComponentModel;
using System.Configuration;
using System.Data;
using System.IO;
using System.Resources;
using System.Text.RegularExpressions;
using System.Threading;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Xml;

using Microsoft.VisualBasic;

using Kentico.CMS.CMSControls;
using Kentico.CMS.DataEngine;
using Kentico.CMS.TreeEngine;
using Kentico.DirectoryUtilities;

namespace Kentico.CMS.Form
{
    /// <summary>
    /// Builds the specified form from the XML form definition
    /// </summary>
    [ToolboxData("<{0}:BasicForm runat=server></{0}:BasicForm>")]
    public class BasicForm : WebControl, INamingContainer
    {

        #region "Variables"

        /// <summary>
        /// XmlDocument defining form (XML form definition)
        /// Use GetFormXMLDoc() to get it so that it gets
        /// reconstructed for state management
        /// </summary>
        protected XmlDocument form;
        /// <summary>
        /// Ok button for save data
        /// </summary>
        public Button btnOK;
        /// <summary>
        /// General connection
        /// </summary>
        protected GeneralConnection mGeneralConnection;
        /// <summary>
        /// Indicates if the processing of form should stop
        /// </summary>
        protected bool mStopProcessing = false;
        /// <summary>
        /// DataSet holding the data to be displayed on the form.
        /// Most likely to be derived from a datasource.
        /// </summary>
        protected DataSet mDataSet;

        /// <summary>
        /// DataRow holding the data to be displayed on the form.
        /// </summary>
        private DataRow mDataRow;

        /// <summary>
        /// TreeProvider
        /// </summary>
        protected TreeProvider mTree;

        /// <summary>
        /// CMSDesk path
        /// </summary>
        private string mCMSDeskPath = null;
        
        /// <summary>
        /// HTML Area toolbar (default value is null). Set this property only if you want to force specific toolbar for given form control.
        /// </summary>
        private string mHtmlAreaToolbar;

        #endregion


        #region "Events"

        /// <summary>
        /// Each hook is a parameterless delegate kept in a private field; the public event
        /// accessors further down combine and remove handlers on these fields, and the raising code
        /// tests the field for null before Invoke, so an event with no subscribers is skipped.
        /// Handlers get no arguments; the form reads back only StopProcessing, which it checks
        /// right after BeforeDataLoad, BeforeValidate, AfterValidate, CheckPermissions, BeforeSave
        /// and AfterSave.
        /// </summary>
        public delegate void OnValidationFailedEventHandler();
        private event OnValidationFailedEventHandler OnValidationFailedEvent;

        public delegate void OnCheckPermissionsEventHandler();
        private event OnCheckPermissionsEventHandler OnCheckPermissionsEvent;

        public delegate void OnBeforeDataLoadEventHandler();
        private event OnBeforeDataLoadEventHandler OnBeforeDataLoadEvent;

        public delegate void OnAfterDataLoadEventHandler();
        private event OnAfterDataLoadEventHandler OnAfterDataLoadEvent;

        public delegate void OnBeforeValidateEventHandler();
        private event OnBeforeValidateEventHandler OnBeforeValidateEvent;

        public delegate void OnAfterValidateEventHandler();
        private event OnAfterValidateEventHandler OnAfterValidateEvent;

        public delegate void OnBeforeSaveEventHandler();
        private event OnBeforeSaveEventHandler OnBeforeSaveEvent;

        public delegate void OnAfterSaveEventHandler();
        private event OnAfterSaveEventHandler OnAfterSaveEvent;

        #endregion

        #region "Properties"

        /// <summary>
        /// Tree provider
        /// </summary>
        public TreeProvider TreeProvider 
        {
            // Only SaveData reads this provider, to look up the edited node's alias path when the
            // CMSAllowOnlyAttachedImages check runs in update mode; it is not created here, so it
            // must be assigned before such a save.
            get
            {
                return this.mTree;
            }
            set
            {
                this.mTree = value;
            }
        }


        /// <summary>
        /// Indicates if button for closing the window should be displayed.
        /// </summary>
        [Browsable(true)]
        [DefaultValue(false)]
        [Description("Indicates if button for closing the window should be displayed.")]
        public bool DisplayCloseWindowButton
        {
            get
            {
                // Writing the default back into ViewState on first read turns a missing entry into
                // false, which is then persisted with the control's view state; IsInsertMode and
                // UseVersioning seed their defaults the same way.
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
        /// Indicates if the control is used for inserting a new document.
        /// </summary>
        [Browsable(true)]
        [DefaultValue(false)]
        [Description("Indicates if the control is used for inserting a new document.")]
        public bool IsInsertMode
        {
            get
            {
                // Insert mode decides three things elsewhere: empty row values are replaced by
                // each field's defaultvalue when the controls are built, hidden fields get their
                // defaults copied into the row, and the attached-images check rejects every src
                // because there is no existing node path to compare with.
                if (ViewState["IsInsertMode"] == null)
                {
                    ViewState["IsInsertMode"] = false;
                }
                return Convert.ToBoolean(ViewState["IsInsertMode"]);
            }
            set
            {
                ViewState["IsInsertMode"] = value;
            }
        }

        /// <summary>
        /// Indicates if versioning is used.
        /// </summary>
        [Browsable(true)]
        [DefaultValue(false)]
        [Description("Indicates if versioning is used.")]
        public bool UseVersioning
        {
            get
            {
                // The flag is only handed on to each CMSUploader built for an 'upload' field; the
                // form itself does nothing else with it.
                if (ViewState["UseVersioning"] == null)
                {
                    ViewState["UseVersioning"] = false;
                }
                return Convert.ToBoolean(ViewState["UseVersioning"]);
            }
            set
            {
                ViewState["UseVersioning"] = value;
            }
        }


        /// <summary>
        /// Physical path to the folder where attachments should be stored.
        /// </summary>
        [Category("Behavior")]
        [Description("Physical path to the folder where attachments should be stored.")]
        public string FolderPath
        {
            get
            {
                // Appending an empty string makes a missing entry read as an empty string rather
                // than null; the value is passed to CMSUploader.FolderPath for 'upload' fields.
                return Convert.ToString(ViewState["FolderPath"]) + "";
            }
            set
            {
                ViewState["FolderPath"] = value;
            }
        }


        /// <summary>
        /// Virtual path to the WYSIWYG editor support folder.
        /// </summary>
        [Category("Behavior")]
        [Description("Virtual path to the WYSIWYG editor support folder.")]
        public string FreeTextBoxSupportFolder
        {
            get
            {
                // The same folder becomes BasePath for the FCKeditor control and SupportFolder for
                // the FreeTextBox control, whichever one the CMSWysiwygEditor setting selects for
                // 'htmlarea' fields.
                return Convert.ToString(ViewState["FreeTextBoxSupportFolder"]) + "";
            }
            set
            {
                ViewState["FreeTextBoxSupportFolder"] = value;
            }
        }


        /// <summary>
        /// Indicates if the processing of form should stop
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public bool StopProcessing
        {
            get
            {
                // The flag lives only in a field, not in ViewState, so it starts false on every
                // request; the constructors reset it, and event handlers set it to halt LoadData
                // or SaveData at their next check.
                return this.mStopProcessing;
            }
            set
            {
                this.mStopProcessing = value;
            }
        }


        /// <summary>
        /// Returns the general connection object.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        [Browsable(false)]
        public GeneralConnection GeneralConnection
        {
            get
            {
                // The connection is created lazily on first use; LoadData uses its DataConnection
                // only to run the settings/query SQL of list fields, so a form without
                // query-backed lists never creates one.
                if (this.mGeneralConnection == null)
                {
                    this.mGeneralConnection = new GeneralConnection();
                }
                return this.mGeneralConnection;
            }
            set
            {
                this.mGeneralConnection = value;
            }
        }


        /// <summary>
        /// Returns the form definition in XML format.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public string FormXML
        {
            get
            {
                // The definition string sits in ViewState so it survives postbacks; GetFormXMLDoc
                // parses it into the form document on first use in each request, so it has to be
                // set before LoadData or SaveData run.
                return Convert.ToString(ViewState["FormXML"]);
            }
            set
            {
                ViewState["FormXML"] = value;
            }
        }

        /// <summary>
        /// DataRow holding the data to be displayed on the form.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public DataRow DataRow
        {
            get
            {
                // An explicitly set row wins; otherwise the first row of the first table of
                // mDataSet is used, and null comes back only when neither has been set.
                if (this.mDataRow != null)
                {
                    return this.mDataRow;
                }
                if (this.mDataSet != null)
                {
                    return this.mDataSet.Tables[0].Rows[0];
                }
                return null;
            }
            set
            {
                // Setting the row also records the DataSet that owns its table, so both fields
                // describe the same data; SetDataRow reassigns the row through this setter after
                // every change.
                this.mDataRow = value;
                this.mDataSet = value.Table.DataSet;
            }
        }

        #endregion


        #region "Methods (public)"

        /// <summary>
        /// Loads the specified form with the specified data.
        /// </summary>
        /// <param name="dr">Datarow holding the data to be presented in the form.</param>
        public void LoadData(DataRow dr)
        {
            // LoadData builds a two-column table with the caption on the left and the input plus
            // its error label on the right, one row per visible field, and then a final row
            // holding the OK button. These locals are reused from field to field, and each branch
            // assigns a fresh control before using it.
            XmlNode currentNode = null;
            Label lblCaption = null;
            TextBox txtTemp = null;
            Label lblLabel = null;
            FreeTextBoxControls.FreeTextBox txtLong = null;
            Kentico.FCKeditorV2.FCKeditor fckLong = null;
            CheckBox chkTemp = null;
            CheckBoxList chkList = null;
            DropDownList dropTemp = null;
            CMSImageSelector img = null;
            CMSUploader file = null;
            HtmlInputFile fileUploader = null;
            DateTimePicker calTemp = null;
            RadioButtonList radTemp = null;
            Label lblError = null;
            XmlNode node = null;
            SeldaTiaUserControl uc = null;

            // Save Datarow;
            this.DataRow = dr;

            // The row is stored before this event so handlers can read or alter DataRow; if a
            // handler sets StopProcessing, the method returns before Controls.Clear and the
            // existing child controls stay as they were.
            if (this.OnBeforeDataLoadEvent != null)
            {
                this.OnBeforeDataLoadEvent.Invoke();
            }

            // Break process if it was set
            if (this.StopProcessing)
            {
                return;
            }

            // Clearing first lets LoadData be called again for another row without duplicating
            // controls; the table markup is written as literal controls around the generated
            // inputs.
            this.Controls.Clear();
            this.Controls.Add(new LiteralControl("<table>"));

            // Load visible = true - fields
            foreach (XmlNode currentNode_loopVariable in this.GetFormXMLDoc().SelectNodes("/form/field[@visible='true']"))
            {
                // Only fields whose visible attribute is exactly 'true' get a table row, and the
                // rows follow the document order of the field nodes.
                currentNode = currentNode_loopVariable;
                this.Controls.Add(new LiteralControl("<tr><td>"));

                // add label
                lblCaption = new Label();
                // The caption always gets a trailing colon; a non-empty description becomes a
                // hover tooltip on the caption rather than visible text.
                lblCaption.Text = this.GetAttributeValue(currentNode, "fieldcaption") + ":";
                lblCaption.CssClass = "EditingFormLabel";
                if (this.GetAttributeValue(currentNode, "fielddescription") + "" != "")
                {
                    lblCaption.ToolTip = this.GetAttributeValue(currentNode, "fielddescription");
                }
                this.Controls.Add(lblCaption);

                this.Controls.Add(new LiteralControl("</td><td>"));

                // The fieldtype is compared lower-cased, so 'TextBox' and 'textbox' reach the same
                // branch; an unknown type adds no input, but the error label below is still
                // created, and SaveData looks that label up for every visible field.
                switch (this.GetAttributeValue(currentNode, "fieldtype").ToLower())
                {
                    case "textbox":

                        // add input field
                        txtTemp = new TextBox();
                        // Every input takes the column name as its ID, and SaveData finds it by
                        // that same ID, so column names must be unique among visible fields. The
                        // default value is used only when the row holds null or DBNull and the
                        // form is in insert mode; in update mode a null value goes through
                        // Convert.ToString(null) and shows as an empty string.
                        txtTemp.ID = this.GetAttributeValue(currentNode, "column");

                        // preset default value
                        if (this.GetDataRowValue(currentNode) == null & this.IsInsertMode)
                        {
                            try
                            {
                                txtTemp.Text = this.GetAttributeValue(currentNode, "defaultvalue");
                            }
                            catch
                            {
                            }
                        }
                        else
                        {
                            txtTemp.Text = Convert.ToString(this.GetDataRowValue(currentNode));
                        }

                        txtTemp.CssClass = "EditingFormTextBox";
                        // MaxLength is applied only when columnsize is numeric; for example, a
                        // columnsize of '50' limits typing in the browser to 50 characters, and
                        // SaveData repeats the same length check on the server.
                        if (Information.IsNumeric(this.GetAttributeValue(currentNode, "columnsize")))
                        {
                            txtTemp.MaxLength = int.Parse(this.GetAttributeValue(currentNode, "columnsize"));
                        }
                        this.Controls.Add(txtTemp);
                        break;
                    case "label":
                        //add label field
                        lblLabel = new Label();
                        // A label shows the value but posts nothing back, so there is no input
                        // here for SaveData to read.
                        lblLabel.ID = this.GetAttributeValue(currentNode, "column");

                        // preset default value
                        if (this.GetDataRowValue(currentNode) == null & this.IsInsertMode)
                        {
                            try
                            {
                                lblLabel.Text = this.GetAttributeValue(currentNode, "defaultvalue");
                            }
                            catch
                            {
                            }
                        }
                        else
                        {
                            lblLabel.Text = Convert.ToString(this.GetDataRowValue(currentNode));
                        }

                        lblLabel.CssClass = "EditingFormLabelField";

                        // Assign label field to database column - needed for label fields to preserver value during post backs
                        try
                        {
                            // SaveData has no branch for Label controls, so whatever text is
                            // written into the row here, including an insert-mode default, is what
                            // stays in the column; a missing column or a type mismatch is
                            // swallowed.
                            this.DataRow[this.GetAttributeValue(currentNode, "column")] = lblLabel.Text;
                        }
                        catch
                        {
                        }

                        this.Controls.Add(lblLabel);
                        break;
                    case "textarea":

                        // add input field for long text
                        txtTemp = new TextBox();
                        txtTemp.ID = this.GetAttributeValue(currentNode, "column");
                        // The text area defaults to 40 columns and 5 rows; a settings/cols or
                        // settings/rows value that does not parse as an integer is ignored and the
                        // default stays.
                        txtTemp.Columns = 40;

                        // size settings
                        if (currentNode.SelectSingleNode("settings/cols") != null)
                        {
                            try
                            {
                                txtTemp.Columns = int.Parse(currentNode.SelectSingleNode("settings/cols").InnerText);
                            }
                            catch (Exception)
                            {
                            }
                        }

                        txtTemp.Rows = 5;
                        if (currentNode.SelectSingleNode("settings/rows") != null)
                        {
                            try
                            {
                                txtTemp.Rows = int.Parse(currentNode.SelectSingleNode("settings/rows").InnerText);
                            }
                            catch (Exception)
                            {
                            }
                        }

                        txtTemp.TextMode = TextBoxMode.MultiLine;

                        // preset default value
                        if (this.GetDataRowValue(currentNode) == null & this.IsInsertMode)
                        {
                            try
                            {
                                txtTemp.Text = this.GetAttributeValue(currentNode, "defaultvalue");
                            }
                            catch
                            {
                            }
                        }
                        else
                        {
                            txtTemp.Text = Convert.ToString(this.GetDataRowValue(currentNode));
                        }

                        txtTemp.CssClass = "EditingFormTextArea";
                        this.Controls.Add(txtTemp);
                        break;
                    case "htmlarea":

                        // The CMSWysiwygEditor setting chooses the editor: only 'fckeditor',
                        // compared trimmed and case-insensitively, selects FCKeditor, and a
                        // missing or any other value falls to FreeTextBox. SaveData repeats this
                        // exact test to know which control type to cast back, so the setting has
                        // to be the same when the form is built and when it is posted.
                        if (ConfigurationManager.AppSettings["CMSWysiwygEditor"] != null && ConfigurationManager.AppSettings["CMSWysiwygEditor"].ToLower().Trim() == "fckeditor")
                        {

                            // add input field for FCKeditor

                            fckLong = new Kentico.FCKeditorV2.FCKeditor();
                            fckLong.ID = this.GetAttributeValue(currentNode, "column");

                            // preset default value
                            if (this.GetDataRowValue(currentNode) == null & this.IsInsertMode)
                            {
                                try
                                {
                                    fckLong.Value = this.GetAttributeValue(currentNode, "defaultvalue");
                                }
                                catch
                                {
                                }
                            }
                            else
                            {
                                fckLong.Value = Convert.ToString(this.GetDataRowValue(currentNode));
                            }

                            fckLong.BasePath = this.FreeTextBoxSupportFolder;
                            fckLong.AutoDetectLanguage = false;
                            // Automatic language detection is switched off, and the editor
                            // language is the two-letter code of the request thread's culture, for
                            // example 'de' under de-DE.
                            fckLong.DefaultLanguage = Thread.CurrentThread.CurrentCulture.TwoLetterISOLanguageName;

                            // If settings for CMSUseFileManagerForImages are set to true
                            if (ConfigurationManager.AppSettings["CMSUseFileManagerForImages"] != null && ConfigurationManager.AppSettings["CMSUseFileManagerForImages"] == "true")
                            {
                                // Use CMSDesk FileManager
                                fckLong.Config["ImageBrowserURL"] = this.CmsDeskPath + "/FileManager/FileManagerFrameset.aspx?style=selectimage";
                            }
                            else
                            {
                                // The image browser points at the file manager when
                                // CMSUseFileManagerForImages is exactly 'true' (case-sensitive
                                // here), and otherwise at the node selector in file mode with a
                                // wider window; the link and Flash browsers use the node selector
                                // in both cases.
                                fckLong.Config["ImageBrowserURL"] = this.CmsDeskPath + "/Content/SelectNodeFrameset.aspx?targetID=FCKEditorLinkDialog&selectiontype=file&style=selectimage";
                                fckLong.Config["ImageBrowserWindowWidth"] = "1000";

                            }

                            fckLong.Config["LinkBrowserURL"] = this.CmsDeskPath + "/Content/SelectNodeFrameset.aspx?targetID=FCKEditorLinkDialog&selectiontype=link";
                            fckLong.Config["FlashBrowserURL"] = this.CmsDeskPath + "/Content/SelectNodeFrameset.aspx?targetID=FCKEditorLinkDialog&selectiontype=file&style=selectimage";
                            fckLong.Config["LinkBrowserWindowWidth"] = "600";
                            fckLong.Config["LinkBrowserWindowHeight"] = "500";

                            // Use toolbar from settings or use default one
                            if (this.HtmlAreaToolbar + "" != "")
                            {
                                // A toolbar set name is applied only when HtmlAreaToolbar is
                                // non-empty; otherwise the editor keeps its own default set.
                                fckLong.ToolbarSet = this.HtmlAreaToolbar;
                            }

                            // Without CMSCSSVirtualPath, the editing area is styled by main.css at
                            // the application root; a configured path is passed through ResolveUrl
                            // so '~/' forms become site-relative URLs.
                            if (ConfigurationManager.AppSettings["CMSCSSVirtualPath"] + "" == "")
                            {
                                fckLong.EditorAreaCSS = this.ResolveUrl("~/main.css");
                            }
                            else
                            {
                                fckLong.EditorAreaCSS = this.ResolveUrl(ConfigurationManager.AppSettings["CMSCSSVirtualPath"]);
                            }


                            // width settings
                            if (currentNode.SelectSingleNode("settings/width") != null)
                            {
                                // Width rules: a non-blank settings/width is parsed as whole
                                // pixels, and a blank or missing one gives 700 pixels. A value
                                // that is not an integer, such as '50%', is ignored and leaves
                                // whatever width the control already has. Height follows the same
                                // rules with 300.
                                if (currentNode.SelectSingleNode("settings/width").InnerText.Trim() + "" != "")
                                {
                                    try
                                    {
                                        fckLong.Width = new Unit(int.Parse(currentNode.SelectSingleNode("settings/width").InnerText));
                                    }
                                    catch (Exception)
                                    {
                                    }
                                }
                                else
                                {
                                    fckLong.Width = new Unit("700");
                                }
                            }
                            else
                            {
                                fckLong.Width = new Unit("700");
                            }

                            // height settings
                            if (currentNode.SelectSingleNode("settings/height") != null)
                            {
                                if (currentNode.SelectSingleNode("settings/height").InnerText.Trim() + "" != "")
                                {
                                    try
                                    {
                                        fckLong.Height = new Unit(int.Parse(currentNode.SelectSingleNode("settings/height").InnerText));
                                    }
                                    catch (Exception)
                                    {
                                    }
                                }
                                else
                                {
                                    fckLong.Height = new Unit("300");
                                }
                            }
                            else
                            {
                                fckLong.Height = new Unit("300");
                            }

                            // FCKeditor is not in the OnPreRender disabling list, so its enabled
                            // state is copied from the form while it is built.
                            fckLong.Enabled = this.Enabled;

                            this.Controls.Add(fckLong);
                        }
                        else
                        {
                            // add input field for HTMLarea
                            txtLong = new FreeTextBoxControls.FreeTextBox();
                            // FreeTextBox is not handled in OnPreRender either; a disabled form
                            // makes it read-only instead.
                            if (!this.Enabled)
                            {
                                txtLong.ReadOnly = true;
                            }
                            txtLong.ID = this.GetAttributeValue(currentNode, "column");

                            // preset default value
                            if (this.GetDataRowValue(currentNode) == null & this.IsInsertMode)
                            {
                                try
                                {
                                    txtLong.Text = this.GetAttributeValue(currentNode, "defaultvalue");
                                }
                                catch
                                {
                                }
                            }
                            else
                            {
                                txtLong.Text = Convert.ToString(this.GetDataRowValue(currentNode));
                            }

                            txtLong.SupportFolder = this.FreeTextBoxSupportFolder;
                            // Unlike the FCKeditor branch, FreeTextBox gets the full culture name,
                            // such as 'en-US'.
                            txtLong.Language = Thread.CurrentThread.CurrentCulture.ToString();

                            if (ConfigurationManager.AppSettings["CMSCSSVirtualPath"] + "" == "")
                            {
                                txtLong.DesignModeCss = this.ResolveUrl("~/main.css");
                            }
                            else
                            {
                                // Here the configured CSS path is assigned as written, without
                                // ResolveUrl, while the FCKeditor branch resolves it; only the
                                // main.css fallback is resolved in this branch.
                                txtLong.DesignModeCss = ConfigurationManager.AppSettings["CMSCSSVirtualPath"];
                            }

                            // adds additional FTB toolbar for displaying the table operations commands
                            FreeTextBoxControls.Toolbar toolbar = new FreeTextBoxControls.Toolbar();
                            // The extra toolbar is attached to the editor before its items are
                            // filled; it holds the five table commands added below.
                            txtLong.Toolbars.Add(toolbar);

                            toolbar.Items.Add(new FreeTextBoxControls.InsertTable());
                            toolbar.Items.Add(new FreeTextBoxControls.InsertTableColumnAfter());
                            toolbar.Items.Add(new FreeTextBoxControls.InsertTableColumnBefore());
                            toolbar.Items.Add(new FreeTextBoxControls.InsertTableRowAfter());
                            toolbar.Items.Add(new FreeTextBoxControls.InsertTableRowBefore());

                            txtLong.ButtonRenderMode = FreeTextBoxControls.ButtonRenderMode.Bitmap;

                            // width settings
                            if (currentNode.SelectSingleNode("settings/width") != null)
                            {
                                try
                                {
                                    // For FreeTextBox only a present settings/width or
                                    // settings/height is applied; an absent or non-numeric one
                                    // leaves the control's own size, with no 700 or 300 fallback
                                    // as in the FCKeditor branch.
                                    txtLong.Width = new Unit(int.Parse(currentNode.SelectSingleNode("settings/width").InnerText));
                                }
                                catch (Exception)
                                {
                                }
                            }

                            // height settings
                            if (currentNode.SelectSingleNode("settings/height") != null)
                            {
                                try
                                {
                                    txtLong.Height = new Unit(int.Parse(currentNode.SelectSingleNode("settings/height").InnerText));
                                }
                                catch (Exception)
                                {
                                }
                            }
                            this.Controls.Add(txtLong);
                        }

                        break;
                    case "checkbox":

                        chkTemp = new CheckBox();
                        chkTemp.ID = this.GetAttributeValue(currentNode, "column");
                        // The checkbox default must be a number: Convert.ToInt32 turns '1' into 1,
                        // which means checked, and '0' into unchecked. A default of 'true' throws
                        // a FormatException that is swallowed and leaves the box unchecked.
                        if (this.GetDataRowValue(currentNode) == null & this.IsInsertMode)
                        {
                            try
                            {
                                chkTemp.Checked = Convert.ToBoolean(Convert.ToInt32(this.GetAttributeValue(currentNode, "defaultvalue")));
                            }
                            catch
                            {
                            }
                        }
                        else
                        {
                            // In update mode a null row value goes through
                            // Convert.ToBoolean(null), which is false, so the box is unchecked.
                            if (Convert.ToBoolean(this.GetDataRowValue(currentNode)))
                            {
                                chkTemp.Checked = true;
                            }
                            else
                            {
                                chkTemp.Checked = false;
                            }
                        }

                        chkTemp.CssClass = "EditingFormCheckBox";
                        this.Controls.Add(chkTemp);
                        break;


                    case "multiplechoice":
                        chkList = new CheckBoxList();
                        chkList.ID = this.GetAttributeValue(currentNode, "column");
                        // Only item elements that have a text attribute are added; a missing value
                        // attribute yields an empty value through GetAttributeValue.
                        foreach (XmlNode node_loopVariable in currentNode.SelectNodes("settings/options/item[@text]"))
                        {
                            node = node_loopVariable;
                            chkList.Items.Add(new ListItem(this.GetAttributeValue(node, "text"), this.GetAttributeValue(node, "value")));
                        }


                        // The query runs in addition to the static options, so its rows are
                        // appended after them; the first result column is the item value and the
                        // second its text.
                        if (currentNode.SelectNodes("settings/query").Count > 0)
                        {
                            string querytext = currentNode.SelectSingleNode("settings/query").InnerText;
                            DataSet ds = this.GeneralConnection.DataConnection.ExecuteQuery(querytext, null, Kentico.CMS.MetadataEngine.MetadataQueryTypeEnum.SQLQuery);
                            DataRow row = null;

                            foreach (DataRow row_loopVariable in ds.Tables[0].Rows)
                            {
                                row = row_loopVariable;
                                // A DBNull in the value column becomes an item with an empty
                                // value, so it is shown but contributes an empty entry when
                                // ticked.
                                if (row[0] == DBNull.Value)
                                {
                                    chkList.Items.Add(new ListItem(Convert.ToString(row[1]), ""));
                                }
                                else
                                {
                                    chkList.Items.Add(new ListItem(Convert.ToString(row[1]), Convert.ToString(row[0])));
                                }
                            }
                        }

                        // preset default values
                        if (this.GetDataRowValue(currentNode) == null & this.IsInsertMode)
                        {
                            try
                            {

                                // Multiple-choice values are stored joined by '|', so a default of
                                // 'red|blue' ticks the items whose values are 'red' and 'blue';
                                // values with no matching item are skipped.
                                string defaultvalue = this.GetAttributeValue(currentNode, "defaultvalue");

                                foreach (string value in defaultvalue.Split('|'))
                                {
                                    if (chkList.Items.FindByValue(value) != null)
                                    {
                                        chkList.Items.FindByValue(value).Selected = true;
                                    }
                                }
                            }
                            catch
                            {
                            }
                        }
                        else
                        {
                            if (this.GetDataRowValue(currentNode) != null)
                            {
                                // Update mode splits the stored value the same way, and SaveData
                                // writes it back in that format, so a round trip keeps the same
                                // ticks.
                                string value = Convert.ToString(this.GetDataRowValue(currentNode));
                                foreach (string val in (value).Split('|'))
                                {
                                    if (chkList.Items.FindByValue(val) != null)
                                    {
                                        chkList.Items.FindByValue(val).Selected = true;
                                    }
                                }
                            }
                        }

                        chkList.CssClass = "EditingFormCheckBoxList";
                        this.Controls.Add(chkList);
                        break;
                    case "upload":
                        // The uploader reads the fixed columns FileName, FileMimeType and FileSize
                        // rather than the field's own column, so the row must contain them; a null
                        // FileSize becomes 0 through Convert.ToInt32.
                        file = new CMSUploader(Convert.ToString(this.GetDataRowValue("FileName")));
                        file.ID = this.GetAttributeValue(currentNode, "column");
                        file.FolderPath = this.FolderPath;
                        file.FileMimeType = Convert.ToString(this.GetDataRowValue("FileMimeType"));
                        file.FileSize = Convert.ToInt32(this.GetDataRowValue("FileSize"));

                        // add css classes
                        file.FileNameTextBox.Attributes.Add("class", "EditingFormUploadFileNameTextBox");
                        file.UploadControl.Attributes.Add("class", "EditingFormUploadControl");
                        file.UploadLabel.Attributes.Add("class", "EditingFormUploadLabel");

                        file.UseVersioning = this.UseVersioning;
                        file.IsInsertMode = this.IsInsertMode;

                        // Wiring the uploader's permission event to InvokeOnCheckPermissions lets
                        // it raise this form's OnCheckPermissions handlers.
                        file.OnCheckPermissions += new CMSUploader.OnCheckPermissionsEventHandler(this.InvokeOnCheckPermissions);

                        this.Controls.Add(file);

                        break;
                    case "uploadfile":
                        // An 'uploadfile' field is a plain file input; its column holds the URL
                        // path of the last saved file, which SaveData computes after writing the
                        // file to disk.
                        fileUploader = new HtmlInputFile();
                        fileUploader.ID = this.GetAttributeValue(currentNode, "column");

                        fileUploader.Attributes.Add("class", "FormUpload");
                        this.Controls.Add(fileUploader);

                        // show last uploaded file
                        LiteralControl lNewLine = new LiteralControl("<br />") ;
                        // The line break and link get IDs derived from the column, so SaveData can
                        // find them by ID and show a newly saved file without rebuilding the form.
                        lNewLine.ID = this.GetAttributeValue(currentNode, "column") + "_newline";

                        HtmlAnchor link = new HtmlAnchor();
                        link.ID = this.GetAttributeValue(currentNode, "column") + "_lastUploadedFile";
                        link.Target = "_blank";
                        // When the row has a path, it becomes both the link target and its text;
                        // otherwise the link is disabled and the line break hidden, so no empty
                        // line shows.
                        if (this.GetDataRowValue(currentNode) != System.DBNull.Value && this.GetDataRowValue(currentNode) != null)
                        {
                            link.HRef = Convert.ToString(this.GetDataRowValue(currentNode));
                            link.InnerText = Convert.ToString(this.GetDataRowValue(currentNode));
                            link.Disabled = false;
                            lNewLine.Visible = true;
                        }
                        else
                        {
                            link.Disabled = true;
                            lNewLine.Visible = false;
                        }
                        this.Controls.Add(lNewLine);
                        this.Controls.Add(link);
                        break;

                    case "imagepath":
                    case "filepath":

                        // Add field to show and pick path to uploaded image
                        img = new CMSImageSelector(Convert.ToString(this.GetDataRowValue(currentNode)));

                        // Both types share CMSImageSelector; 'filepath' only switches off the
                        // image preview.
                        if (this.GetAttributeValue(currentNode, "fieldtype").ToLower() == "filepath")
                        {
                            img.ShowImagePreview = false;
                        }

                        img.ID = this.GetAttributeValue(currentNode, "column");

                        // The preview size comes from width and height elements directly under the
                        // field node, not under settings as for the editors.
                        if (currentNode.SelectSingleNode("width") != null)
                        {
                            img.ImageWidth = currentNode.SelectSingleNode("width").InnerText;
                        }
                        if (currentNode.SelectSingleNode("height") != null)
                        {
                            img.ImageHeight = currentNode.SelectSingleNode("height").InnerText;
                        }

                        // The selector's file manager lives under the CMS desk path that
                        // CmsDeskPath resolves from configuration.
                        img.FileManagerVirtualPath = this.CmsDeskPath + "/filemanager";

                        // preset default value
                        if (this.GetDataRowValue(currentNode) == null & this.IsInsertMode)
                        {
                            try
                            {
                                img.ImagePath = this.GetAttributeValue(currentNode, "defaultvalue");
                            }
                            catch
                            {
                            }
                        }
                        else
                        {
                            img.ImagePath = Convert.ToString(this.GetDataRowValue(currentNode));
                        }

                        // add css classes
                        img.ImagePathTextBox.CssClass = "EditingFormImagePathTextBox";
                        img.ImagePreviewControl.CssClass = "EditingFormImagePathPreview";
                        img.SelectImageButton.Attributes.Add("class", "EditingFormImagePathButton");
                        img.ClearPathButton.Attributes.Add("class", "EditingFormImagePathClearButton");
                        // The clear button appears only when allowempty is exactly 'true'; this
                        // comparison is case-sensitive, while SaveData's empty check lower-cases
                        // the attribute.
                        if (this.GetAttributeValue(currentNode, "allowempty") == "true")
                        {
                            img.ShowClearButton = true;
                        }
                        else
                        {
                            img.ShowClearButton = false;
                        }

                        this.Controls.Add(img);
                        break;
                    case "dropdownlist":

                        dropTemp = new DropDownList();
                        dropTemp.ID = this.GetAttributeValue(currentNode, "column");

                        // selected records whether the row value matched any item, so the
                        // defaultvalue fallback runs only when nothing matched; unlike most other
                        // field types, this fallback also applies in update mode.
                        bool selected = false;

                        // add items
                        if (currentNode.SelectNodes("settings/options/item").Count > 0)
                        {
                            // Static options take precedence, and the query below runs only when
                            // there are no item elements. Each item here must carry both text and
                            // value attributes, because they are read directly from the node.
                            foreach (XmlNode node_loopVariable in currentNode.SelectNodes("settings/options/item"))
                            {
                                node = node_loopVariable;
                                dropTemp.Items.Add(new ListItem(node.Attributes["text"].Value, node.Attributes["value"].Value));
                                // Selection compares the item value with the row value as strings,
                                // so an integer column value of 3 matches an item value of '3'.
                                if (this.GetDataRowValue(currentNode) != null && node.Attributes["value"].Value == Convert.ToString(this.GetDataRowValue(currentNode)))
                                {
                                    dropTemp.SelectedValue = Convert.ToString(this.GetDataRowValue(currentNode));
                                    selected = true;
                                }
                            }

                        }
                        else if (currentNode.SelectNodes("settings/query").Count > 0)
                        {
                            string querytext = currentNode.SelectSingleNode("settings/query").InnerText;
                            DataSet ds = this.GeneralConnection.DataConnection.ExecuteQuery(querytext, null, Kentico.CMS.MetadataEngine.MetadataQueryTypeEnum.SQLQuery);
                            DataRow row = null;

                            foreach (DataRow row_loopVariable in ds.Tables[0].Rows)
                            {
                                row = row_loopVariable;
                                if (row[0] == DBNull.Value)
                                {
                                    dropTemp.Items.Add(new ListItem(Convert.ToString(row[1]), ""));
                                }
                                else
                                {
                                    dropTemp.Items.Add(new ListItem(Convert.ToString(row[1]), Convert.ToString(row[0])));

                                    // Query rows with a DBNull key are added but never compared,
                                    // so such an item is selected only through the default
                                    // fallback.
                                    if (Convert.ToString(row[0]) == Convert.ToString(this.GetDataRowValue(currentNode)))
                                    {
                                        dropTemp.SelectedValue = Convert.ToString(row[0]);
                                        selected = true;
                                    }
                                }
                            }
                        }

                        // preset default value
                        if (!selected)
                        {
                            // Setting a value that has no matching item is wrapped in try, so a
                            // stale or missing defaultvalue leaves the list's own initial
                            // selection instead of stopping the form.
                            try
                            {
                                dropTemp.SelectedValue = this.GetAttributeValue(currentNode, "defaultvalue");
                            }
                            catch
                            {
                            }
                        }

                        dropTemp.CssClass = "EditingFormDropDownList";
                        // Enabled is copied here, and OnPreRender also disables drop-down lists
                        // when the form is disabled.
                        dropTemp.Enabled = this.Enabled;
                        this.Controls.Add(dropTemp);
                        break;
                    case "radiobuttons":
                        radTemp = new RadioButtonList();
                        radTemp.ID = this.GetAttributeValue(currentNode, "column");

                        // add items
                        foreach (XmlNode node_loopVariable in currentNode.SelectNodes("settings/options/item[@text]"))
                        {
                            // As with multiple choice, static items with a text attribute come
                            // first and any query rows are appended after them.
                            node = node_loopVariable;
                            radTemp.Items.Add(new ListItem(this.GetAttributeValue(node, "text"), this.GetAttributeValue(node, "value")));
                        }

                        if (currentNode.SelectNodes("settings/query").Count > 0)
                        {
                            string querytext = currentNode.SelectSingleNode("settings/query").InnerText;
                            DataSet ds = this.GeneralConnection.DataConnection.ExecuteQuery(querytext, null, Kentico.CMS.MetadataEngine.MetadataQueryTypeEnum.SQLQuery);
                            DataRow row = null;

                            foreach (DataRow row_loopVariable in ds.Tables[0].Rows)
                            {
                                row = row_loopVariable;
                                if (row[0] == DBNull.Value)
                                {
                                    radTemp.Items.Add(new ListItem(Convert.ToString(row[1]), ""));
                                }
                                else
                                {
                                    radTemp.Items.Add(new ListItem(Convert.ToString(row[1]), Convert.ToString(row[0])));
                                    if (Convert.ToString(row[0]) == Convert.ToString(this.GetDataRowValue(currentNode)))
                                    {
                                        radTemp.SelectedValue = Convert.ToString(row[0]);
                                    }
                                }
                            }
                        }

                        // preset default value
                        if (this.GetDataRowValue(currentNode) == null & this.IsInsertMode)
                        {
                            // In insert mode with no row value, the default item is chosen, or
                            // else the first item; an empty list makes Items[0] throw, and the
                            // catch absorbs that.
                            try
                            {
                                string defaultvalue = this.GetAttributeValue(currentNode, "defaultvalue");
                                if (radTemp.Items.FindByValue(defaultvalue) != null)
                                {
                                    radTemp.Items.FindByValue(defaultvalue).Selected = true;
                                }
                                else if (radTemp.Items[0] != null)
                                {
                                    radTemp.Items[0].Selected = true;
                                }
                            }
                            catch
                            {
                            }
                        }
                        else
                        {
                            if (this.GetDataRowValue(currentNode) != null)
                            {
                                // In update mode a stored value with no matching item selects the
                                // first item instead, while a null stored value leaves no
                                // selection.
                                string value = Convert.ToString(this.GetDataRowValue(currentNode));
                                if (radTemp.Items.FindByValue(value) != null)
                                {
                                    radTemp.Items.FindByValue(value).Selected = true;
                                }
                                else if (radTemp.Items[0] != null)
                                {
                                    radTemp.Items[0].Selected = true;
                                }
                            }
                        }


                        radTemp.CssClass = "EditingFormRadioButtonList";
                        this.Controls.Add(radTemp);

                        break;
                    case "calendar":
                        // insert calendar control
                        calTemp = new DateTimePicker();
                        calTemp.ID = this.GetAttributeValue(currentNode, "column");
                        // AllowEmptyValue mirrors allowempty only when it is exactly 'true';
                        // SaveData's own empty check treats DateTime.MinValue as the empty date.
                        if (this.GetAttributeValue(currentNode, "allowempty") == "true")
                        {
                            calTemp.AllowEmptyValue = true;
                        }
                        else
                        {
                            calTemp.AllowEmptyValue = false;
                        }
                        calTemp.SupportFolder = this.CmsDeskPath + "/calendar";
                        calTemp.DateTimeTextBox.CssClass = "EditingFormCalendarTextBox";

                        // Time editing stays on unless a settings/editTime element has the text
                        // 'false'.
                        if (currentNode.SelectNodes("settings/editTime[. = 'false']").Count > 0)
                        {
                            calTemp.EditTime = false;
                        }
                        else
                        {
                            calTemp.EditTime = true;
                        }

                        // preset default value
                        if (this.GetDataRowValue(currentNode) == null & this.IsInsertMode)
                        {
                            try
                            {
                                // The default is parsed with DateTime.Parse under the current
                                // culture; a default that does not parse is ignored and the picker
                                // keeps its own initial value.
                                calTemp.SelectedDateTime = DateTime.Parse(this.GetAttributeValue(currentNode, "defaultvalue"));
                            }
                            catch
                            {
                            }
                        }
                        else
                        {
                            // A null row value becomes DateTime.MinValue through
                            // Convert.ToDateTime(null), which is the same marker SaveData writes
                            // back as DBNull.
                            calTemp.SelectedDateTime = Convert.ToDateTime(this.GetDataRowValue(currentNode));
                        }

                        calTemp.Enabled = this.Enabled;

                        this.Controls.Add(calTemp);

                        break;
                    // Custom controls are loaded by the file name in settings/controlname, first
                    // from the _CustomFormControls folder under CMSMetadataFolder. If LoadControl
                    // or the cast throws, they are loaded from the Metadata folder under the CMS
                    // desk path. The result must be a SeldaTiaUserControl, and it receives the
                    // column value, the whole row and the form's enabled state.
                    case "usercontrol":
                        // get control from user defined path
                        try
                        {
                            // Form control is in metadata folder (recommended)
                            uc = (SeldaTiaUserControl)(this.Page.LoadControl(ConfigurationManager.AppSettings["CMSMetadataFolder"] + "/_CustomFormControls/" + currentNode.SelectSingleNode("settings/controlname").InnerText));
                        }
                        catch (Exception)
                        {
                            // Form control is from file system
                            uc = (SeldaTiaUserControl)(this.Page.LoadControl(this.CmsDeskPath + "/Metadata/_CustomFormControls/" + currentNode.SelectSingleNode("settings/controlname").InnerText));
                        }

                        uc.ID = this.GetAttributeValue(currentNode, "column");
                        uc.Value = this.GetDataRowValue(currentNode);
                        uc.DataDR = dr;
                        uc.Enabled = this.Enabled;
                        this.Controls.Add(uc);
                        break;
                }

                // The line break and error label follow every visible field, whatever its type;
                // the label's ID is the column plus '_ErrorLabel', and SaveData looks it up by
                // that ID to clear it and add messages.
                this.Controls.Add(new LiteralControl("<br/>"));

                lblError = new Label();
                lblError.Text = "";
                lblError.ID = this.GetAttributeValue(currentNode, "column") + "_ErrorLabel";
                lblError.CssClass = "EditingFormErrorLabel";
                this.Controls.Add(lblError);

                this.Controls.Add(new LiteralControl("</td></tr>"));
            }

            // Hidden fields get no control, so in insert mode their defaults go straight into the
            // row. The XPath '!=' only matches nodes that have a visible attribute with some other
            // value, so a field with no visible attribute is selected by neither query.
            if (this.IsInsertMode)
            {
                // Load visible != true - fields
                foreach (XmlNode currentNode_loopVariable in this.GetFormXMLDoc().SelectNodes("/form/field[@visible!='true']"))
                {
                    currentNode = currentNode_loopVariable;
                    // Assign default values to not visible columns
                    try
                    {
                        // A default is written only where the column is still DBNull, so values
                        // the caller already put in the row are kept; the defaultvalue string is
                        // assigned as it is, and a missing column or a failed conversion is
                        // swallowed.
                        if (this.DataRow[this.GetAttributeValue(currentNode, "column")] == DBNull.Value)
                        {
                            this.DataRow[this.GetAttributeValue(currentNode, "column")] = this.GetAttributeValue(currentNode, "defaultvalue");
                        }
                    }
                    catch
                    {
                    }
                }
            }

            // Show ok button
            this.Controls.Add(new LiteralControl("<tr><td>&nbsp;</td><td>"));
            // btnOK is the instance created in the constructor; it is re-added after every clear,
            // so the click handler attached in CreateChildControls stays on the same object.
            this.Controls.Add(this.btnOK);

            if (this.DisplayCloseWindowButton)
            {
                // The close button is plain markup, not a server control, so clicking it posts
                // nothing; its caption is HTML-encoded before it is placed in the value attribute.
                this.Controls.Add(new LiteralControl("&nbsp;&nbsp;<input type=\"button\" style=\"width:200px\" onclick=\"javascript:frames.top.close();\" value=\"" + this.Context.Server.HtmlEncode(ResMan.GetString("BasicForm.CloseWindow")) + "\" class=\"FormButton\">"));
            }
            this.Controls.Add(new LiteralControl("</td></tr>"));

            this.Controls.Add(new LiteralControl("</table>"));

            // AfterDataLoad runs once the full table is in place, so handlers can find fields by
            // column ID; StopProcessing is not checked after it.
            if (this.OnAfterDataLoadEvent != null)
            {
                this.OnAfterDataLoadEvent.Invoke();
            }
        }

        /// <summary>
        /// Saves the specified form
        /// </summary>
        /// <param name="redirectUrlAfterSave">URL for redirect after save</param>
        public void SaveData(string redirectUrlAfterSave)
        {
            // SaveData makes two passes over different sets. Validation walks the visible field
            // nodes of the definition, and saving walks every column of the row's table, copying
            // from any control whose ID equals the column name. Only the row is changed, and
            // nothing in this method writes it anywhere else.
            DataColumn column = null;
            Control control = null;
            XmlNode node = null;
            Label errorLbl = null;
            // validationOK gathers failures from all fields, so every error label is filled in one
            // postback rather than stopping at the first bad field.
            bool validationOK = true;
            // DateTime.MinValue is the picker's empty marker: validation treats it as no date, and
            // saving turns it into DBNull.
            DateTime emptyDate = DateTime.MinValue;
            object temp = null;

            // A handler of OnBeforeValidate can stop the whole save, in which case no error label
            // is touched.
            if (this.OnBeforeValidateEvent != null)
            {
                this.OnBeforeValidateEvent.Invoke();
            }

            // Break process if it was set
            if (this.StopProcessing)
            {
                return;
            }

            // Do the validations
            foreach (XmlNode currentNode in this.GetFormXMLDoc().SelectNodes("/form/field[@visible='true']"))
            {
                node = currentNode;
                // The error label from LoadData is found by ID and cleared, so messages from a
                // previous postback disappear when the field is now valid; text below is appended,
                // so one field can show several messages.
                errorLbl = (Label)this.FindControl(this.GetAttributeValue(node, "column") + "_ErrorLabel");
                errorLbl.Text = "";

                switch (this.GetAttributeValue(node, "fieldtype").ToLower())
                {
                    case "textbox":
                        //fetch the control value and evaluate the value for text length
                        temp = ((TextBox)this.FindControl((this.GetAttributeValue(node, "column")))).Text;

                        // Length is checked against columnsize only when it is numeric; with a
                        // columnsize of '10', a 12-character entry adds ErrorTextTooLong.
                        if (Information.IsNumeric(this.GetAttributeValue(node, "columnsize")) && Convert.ToString(temp).Length > int.Parse(this.GetAttributeValue(node, "columnsize")))
                        {
                            errorLbl.Text += ResMan.GetString("BasicForm.ErrorTextTooLong");
                            validationOK = false;
                        }

                        // Check for empty value
                        if (this.GetAttributeValue(node, "allowempty").ToLower() != "true" && Convert.ToString(temp).Trim() + "" == "")
                        {
                            // The empty check trims the text, so '   ' counts as empty unless
                            // allowempty is 'true' in any letter case.
                            errorLbl.Text += ResMan.GetString("BasicForm.ErrorEmptyValue");
                            validationOK = false;
                        }

                        break;
                    case "textarea":
                        //fetch the control value and evaluate the value for empty value
                        temp = ((TextBox)this.FindControl((this.GetAttributeValue(node, "column")))).Text;
                        // Check for empty value
                        if (this.GetAttributeValue(node, "allowempty").ToLower() != "true" && Convert.ToString(temp).Trim() + "" == "")
                        {
                            errorLbl.Text += ResMan.GetString("BasicForm.ErrorEmptyValue");
                            validationOK = false;
                        }

                        // Text areas use settings/size, not columnsize, as their limit, and the
                        // message is formatted with the limit and the actual length, for example 5
                        // and 8 for 'abcdefgh'.
                        if (node.SelectSingleNode("settings/size") != null)
                        {
                            if (Information.IsNumeric(node.SelectSingleNode("settings/size").InnerText))
                            {
                                int size = int.Parse(node.SelectSingleNode("settings/size").InnerText);
                                string originalText = Convert.ToString(temp);
                                if (originalText.Length > size)
                                {
                                    errorLbl.Text += string.Format(ResMan.GetString("BasicForm.TooLong"), size, originalText.Length);
                                    validationOK = false;
                                }
                            }
                        }

                        break;
                    case "htmlarea":
                        //fetch the control value and evaluate the value for empty value

                        if (ConfigurationManager.AppSettings["CMSWysiwygEditor"] != null && ConfigurationManager.AppSettings["CMSWysiwygEditor"].ToLower().Trim() == "fckeditor")
                        {
                            // The same CMSWysiwygEditor test as in LoadData picks which control
                            // type to cast the found control to.
                            temp = ((Kentico.FCKeditorV2.FCKeditor)this.FindControl((this.GetAttributeValue(currentNode, "column")))).Value;
                        }
                        else
                        {
                            temp = ((FreeTextBoxControls.FreeTextBox)this.FindControl((this.GetAttributeValue(currentNode, "column")))).Text;
                        }

                        // Check length
                        if (node.SelectSingleNode("settings/size") != null)
                        {
                            if (Information.IsNumeric(node.SelectSingleNode("settings/size").InnerText))
                            {
                                int size = int.Parse(node.SelectSingleNode("settings/size").InnerText);
                                // The size limit counts visible characters: line breaks between
                                // tags are removed, tags are stripped, and each listed entity
                                // counts as one character. For example, '<p>Tom &amp; Jerry</p>'
                                // becomes 'Tom &amp; Jerry' and then 'Tom @ Jerry', which is 11
                                // characters.
                                string originalText = Convert.ToString(temp);
                                // Remove white characters from original string
                                originalText = Regex.Replace(originalText, @"(>)(\r|\n)*(<)", "><");
                                // Strip html tags from original text
                                originalText = Regex.Replace(originalText, "(<[^>]*>)([^<]*)", "$2");
                                // Replace entities with one character (entities counts as one character)
                                originalText = Regex.Replace(originalText, "(&#x?[0-9]{2,4};|&quot;|&amp;|&nbsp;|&lt;|&gt;|&euro;|&copy;|&reg;|&permil;|&Dagger;|&dagger;|&lsaquo;|&rsaquo;|&bdquo;|&rdquo;|&ldquo;|&sbquo;|&rsquo;|&lsquo;|&mdash;|&ndash;|&rlm;|&lrm;|&zwj;|&zwnj;|&thinsp;|&emsp;|&ensp;|&tilde;|&circ;|&Yuml;|&scaron;|&Scaron;)", "@");

                                if (originalText.Length > size)
                                {
                                    errorLbl.Text += string.Format(ResMan.GetString("BasicForm.TooLong"), Convert.ToString(size), Convert.ToString(originalText.Length));
                                    validationOK = false;
                                }
                            }

                        }

                        // Check for empty value
                        if (this.GetAttributeValue(node, "allowempty").ToLower() != "true" && Convert.ToString(temp).Trim() + "" == "")
                        {
                            errorLbl.Text += ResMan.GetString("BasicForm.ErrorEmptyValue");
                            validationOK = false;
                        }


                        // Check for src elements referencing server only images
                        if (ConfigurationManager.AppSettings["CMSAllowOnlyAttachedImages"] != null && ConfigurationManager.AppSettings["CMSAllowOnlyAttachedImages"].ToLower().Trim() == "true")
                        {
                            // When CMSAllowOnlyAttachedImages is 'true', every src value in the
                            // HTML must contain the edited document's alias path; the locals below
                            // hold that path and the current match.
                            Kentico.CMS.TreeEngine.TreeNode treeNode = null;
                            string aliasPath = "";
                            string sText = null;
                            MatchCollection results;
                            System.Text.RegularExpressions.Match prom;
                            string src = null;
                            string compareSubstring = "";

                            // Load node only in update mode
                            if (this.IsInsertMode == false)
                            {
                                // In update mode, the row's NodeID selects the tree node whose
                                // AliasPath is the comparison base; insert mode has no node yet
                                // and skips this lookup.
                                treeNode = this.TreeProvider.SelectSingleNode(Convert.ToInt32(this.DataRow["NodeID"]));
                                aliasPath = Convert.ToString(treeNode.GetValue("AliasPath"));
                            }

                            // The pattern takes the text after 'src=' and any double quotes, up to
                            // the next double quote or '>', so src="/a/b.png" yields /a/b.png.
                            sText = Convert.ToString(temp);

                            // Get collection of src values used in img tags.
                            results = Regex.Matches(sText, "src=\\\"*([^\\\">]*)", RegexOptions.Multiline);

                            // Iterate through results
                            foreach (System.Text.RegularExpressions.Match prom_loopVariable in results)
                            {
                                prom = prom_loopVariable;
                                // Each src is lower-cased and '%20' turned back into a space
                                // before comparing, since the alias path is lower-cased as well.
                                src = prom.Groups[1].ToString().ToLower().Replace("%20", " ");

                                // Get alias path of the destination and remove cultire suffix
                                if (aliasPath + "" != "")
                                {
                                    // The base is the lower-cased alias path passed through
                                    // CommonControlFunctions.RemoveCultureFromAliasPath, or '/'
                                    // when no path was loaded.
                                    compareSubstring = CommonControlFunctions.RemoveCultureFromAliasPath(aliasPath.ToLower());
                                }
                                else
                                {
                                    compareSubstring = "/";
                                }

                                // Compare node's alias path to src of the image
                                if (this.IsInsertMode || !src.StartsWith("/") || Strings.InStr(src, compareSubstring, CompareMethod.Binary) == 0)
                                {
                                    // Image's src is not within this document node's directory
                                    errorLbl.Text += ResMan.GetString("BasicForm.ErrorSrcNotAllowed");
                                    validationOK = false;
                                    break;
                                }
                            }
                        }
                        break;
                    case "checkbox":
                        //no empty value check for this type
                        temp = ((CheckBox)this.FindControl((this.GetAttributeValue(node, "column")))).Checked;
                        // A checkbox has no empty check; its Boolean is still placed in temp for
                        // the data type check below.
                        break;
                    case "imagepath":
                    case "filepath":
                        //fetch the control value and evaluate the value for empty value
                        temp = ((CMSImageSelector)this.FindControl((this.GetAttributeValue(node, "column")))).ImagePath;

                        // Check for empty value
                        if (this.GetAttributeValue(node, "allowempty").ToLower() != "true" && Convert.ToString(temp).Trim() + "" == "")
                        {
                            errorLbl.Text += ResMan.GetString("BasicForm.ErrorEmptyValue");
                            validationOK = false;
                        }
                        break;
                    case "upload":
                        //fetch the control value
                        CMSUploader file = (CMSUploader)this.FindControl((this.GetAttributeValue(node, "column")));
                        // Uploader errors take priority, and an empty file name is rejected only
                        // when the uploader reports none; this happens whatever allowempty says.
                        temp = file.FileName;

                        // Check for validity of the file
                        if (file.ErrorMessage.Trim() + "" != "")
                        {
                            errorLbl.Text += " " + file.ErrorMessage;
                            validationOK = false;
                        }
                        else if (Convert.ToString(temp).Trim() + "" == "")
                        {
                            errorLbl.Text += " " + ResMan.GetString("BasicForm.ErrorNoFile");
                            validationOK = false;
                        }
                        break;
                    case "uploadfile":
                        // Fetch the control value
                        HtmlInputFile control_file = (HtmlInputFile)this.FindControl((this.GetAttributeValue(node, "column")));
                        // temp holds the file name the browser sent with the posted file, which is
                        // what the allowempty test and the type check examine.
                        temp = control_file.PostedFile.FileName;

                        // Check for empty value
                        if (this.GetAttributeValue(node, "allowempty").ToLower() != "true" && Convert.ToString(temp).Trim() + "" == "")
                        {
                            errorLbl.Text += ResMan.GetString("BasicForm.ErrorEmptyValue");
                            validationOK = false;
                        }

                        // Check for file type
                        if (validationOK)
                        {
                            // The type check runs only while no failure has yet been recorded for
                            // any field, and it is skipped for an allowed empty upload.
                            if (!(this.GetAttributeValue(node, "allowempty").ToLower() == "true" && Convert.ToString(temp).Trim() + "" == ""))
                            {


                                String fileName = Convert.ToString(temp);

                                // Get uploaded file extension
                                string extension = Path.GetExtension(fileName).TrimStart('.');


                                // Get file types from node
                                bool fileTypeMatches = false;
                                // settings/fileTypes lists extensions separated by ';' and written
                                // without dots. The extension from Path.GetExtension loses its dot
                                // and is compared case-insensitively, so 'photo.PNG' passes with
                                // 'jpg;png'. An empty list allows any type.
                                string allowedFileTypes = node.SelectSingleNode("settings/fileTypes").InnerXml;

                                if ((allowedFileTypes + "") != "")
                                {
                                    foreach (string allowedType in allowedFileTypes.Split(';'))
                                    {
                                        if (extension.ToLower() == allowedType.ToLower())
                                        {
                                            // file type match
                                            fileTypeMatches = true;
                                        }
                                    }
                                }
                                else
                                {
                                    // No row match found, but no types are specified
                                    fileTypeMatches = true;
                                }

                                // The message shows the allowed list with ';' replaced by ',', for
                                // example 'jpg,png'.
                                if (!fileTypeMatches)
                                {
                                    // file type doesn't match any filetype defined in the settings
                                    errorLbl.Text += " " + string.Format(ResMan.GetString("BasicForm.ErrorWrongFileType"), node.SelectSingleNode("settings/fileTypes").InnerXml.Replace(';', ','));
                                    validationOK = false;
                                }
                            }
                        }

                        break;
                    // For a CheckBoxList, SelectedValue is the value of the first ticked item, or
                    // empty when none is ticked, which is enough to detect an empty choice.
                    case "multiplechoice":
                        //fetch the control value and evaluate the value for empty value
                        temp = ((CheckBoxList)this.FindControl((this.GetAttributeValue(node, "column")))).SelectedValue;
                        // Check for empty value
                        if (this.GetAttributeValue(node, "allowempty").ToLower() != "true" && Convert.ToString(temp).Trim() + "" == "")
                        {
                            errorLbl.Text += ResMan.GetString("BasicForm.ErrorEmptyValue");
                            validationOK = false;
                        }
                        break;
                    // The empty check reads SelectedValue, so a selected item whose value is ''
                    // counts as empty, just like a query row whose key was DBNull.
                    case "dropdownlist":
                        //fetch the control value and evaluate the value for empty value
                        temp = ((DropDownList)this.FindControl(GetAttributeValue(node, "column"))).SelectedValue;
                        // Check for empty value
                        if (this.GetAttributeValue(node, "allowempty").ToLower() != "true" && Convert.ToString(temp).Trim() + "" == "")
                        {
                            errorLbl.Text += ResMan.GetString("BasicForm.ErrorEmptyValue");
                            validationOK = false;
                        }
                        break;
                    // Calendar validation parses the typed text itself, so text that is not a
                    // valid date is reported instead of being taken as an empty date.
                    case "calendar":
                        //fetch the control value and evaluate the value for empty value
                        string datetimeText;
                        try
                        {
                            datetimeText = ((DateTimePicker)(this.FindControl((this.GetAttributeValue(node, "column"))))).DateTimeTextBox.Text;
                            if (datetimeText.Trim() + "" != "")
                            {
                                // DateTime.Parse is called only so that bad input throws; its
                                // result is discarded, and SelectedDateTime is read separately.
                                DateTime.Parse(((DateTimePicker)(this.FindControl((this.GetAttributeValue(node, "column"))))).DateTimeTextBox.Text);
                            }

                            temp = ((DateTimePicker)(this.FindControl((this.GetAttributeValue(node, "column"))))).SelectedDateTime;

                            // Check for empty value
                            if (this.GetAttributeValue(node, "allowempty").ToLower() != "true" && Convert.ToDateTime(temp) == emptyDate)
                            {
                                errorLbl.Text += ResMan.GetString("BasicForm.ErrorEmptyValue");
                                validationOK = false;
                            }
                        }
                        catch (Exception)
                        {
                            // The message appends a fixed sample date formatted by the current
                            // culture so the user sees the expected layout; a date-and-time sample
                            // is shown when EditTime is on, and the short date pattern otherwise.
                            DateTime eDate = new DateTime(2005, 01, 31);
                            DateTime eDateAndTime = new DateTime(2005, 01, 31, 11, 59, 59);

                            // Check if picker allow time edit
                            if (((DateTimePicker)(this.FindControl((this.GetAttributeValue(node, "column"))))).EditTime)
                            {
                                // Show date and time sample
                                errorLbl.Text += ResMan.GetString("BasicForm.ErrorInvalidDateTime") + " " + Convert.ToString(eDateAndTime);
                            }
                            else
                            {
                                // Show date sample
                                errorLbl.Text += ResMan.GetString("BasicForm.ErrorInvalidDate") + " " + eDate.ToString("d");

                            }


                            validationOK = false;
                        }
                        break;
                    case "usercontrol":
                        //fetch the control value and evaluate the value for empty value
                        temp = ((SeldaTiaUserControl)this.FindControl((this.GetAttributeValue(node, "column")))).Value;

                        // Check for empty value
                        if (((SeldaTiaUserControl)this.FindControl((this.GetAttributeValue(node, "column")))).IsValid() == false)
                        {
                            // The user control validates itself through IsValid; nothing is added
                            // to the error label here, so any message comes from the control.
                            validationOK = false;
                        }

                        break;
                }

                // Check data type
                if (this.GetAttributeValue(node, "fieldtype").ToLower() != "label")
                {
                    // After the type-specific checks, a columntype of 'integer' or 'double' is
                    // tested by parsing temp's string form, skipping empty values; label fields,
                    // which post no value, are excluded. For example, '12' passes as an integer,
                    // '12.5' adds ErrorNotInteger but passes as a double, and 'abc' fails both.
                    switch (this.GetAttributeValue(node, "columntype").ToLower())
                    {
                        case "integer":
                            try
                            {
                                if (Convert.ToString(temp) + "" != "")
                                {
                                    int.Parse(Convert.ToString(temp));
                                }
                            }
                            catch (Exception)
                            {
                                errorLbl.Text += ResMan.GetString("BasicForm.ErrorNotInteger");
                                validationOK = false;
                            }

                            break;
                        case "double":
                            try
                            {
                                if (Convert.ToString(temp) + "" != "")
                                {
                                    // Parsing uses the current culture, so the decimal separator
                                    // expected depends on the request thread's culture.
                                    double.Parse(Convert.ToString(temp));
                                }
                            }
                            catch (Exception)
                            {
                                errorLbl.Text += ResMan.GetString("BasicForm.ErrorNotNumber");
                                validationOK = false;
                            }

                            break;
                    }
                }
            }

            // OnAfterValidate runs whether or not validation succeeded; validationOK is local, so
            // handlers cannot change it, but they can halt the save with StopProcessing.
            if (this.OnAfterValidateEvent != null)
            {
                this.OnAfterValidateEvent.Invoke();
            }

            // Break process if it was set
            if (this.StopProcessing)
            {
                return;
            }

            // A failed validation raises OnValidationFailed and returns before permissions are
            // checked or any value reaches the row.
            if (!validationOK)
            {
                if (this.OnValidationFailedEvent != null)
                {
                    this.OnValidationFailedEvent.Invoke();
                }
                return;
            }

            // Permission handlers run only after successful validation; setting StopProcessing
            // there prevents every write to the row.
            if (this.OnCheckPermissionsEvent != null)
            {
                this.OnCheckPermissionsEvent.Invoke();
            }

            // Break process if it was set
            if (this.StopProcessing)
            {
                return;
            }

            // Register OnSave event
            if (this.OnBeforeSaveEvent != null)
            {
                // OnBeforeSave is the last point at which the row still holds its loaded values,
                // and a handler can still halt the save before the column loop below.
                this.OnBeforeSaveEvent.Invoke();
            }

            // Break process if it was set
            if (this.StopProcessing)
            {
                return;
            }

            // Save visible fields
            foreach (System.Data.DataColumn currentColumn in this.DataRow.Table.Columns)
            {
                // Saving is driven by the row's columns, not by the form definition: each column
                // whose name matches a control ID is copied, so hidden fields and columns without
                // controls keep their row values.
                column = currentColumn;
                control = this.FindControl(column.ColumnName);
                string val = null;

                if (control != null)
                {
                    // The branch is chosen by the runtime type's simple name, so a subclass with
                    // another name falls to default unless it is a compiled user control, which is
                    // handled after the switch.
                    switch (control.GetType().Name)
                    {
                        case "TextBox":
                            //apply the value of the control to the column in the datarow
                            this.SetDataRow(column.ColumnName, ((TextBox)control).Text);
                            break;
                        case "FreeTextBox":
                            this.SetDataRow(column.ColumnName, ((FreeTextBoxControls.FreeTextBox)control).Text);
                            break;
                        case "FCKeditor":
                            this.SetDataRow(column.ColumnName, ((Kentico.FCKeditorV2.FCKeditor)control).Value);
                            break;
                        case "CheckBox":
                            if (((CheckBox)control).Checked)
                            {
                                this.SetDataRow(column.ColumnName, true);
                            }
                            else
                            {
                                this.SetDataRow(column.ColumnName, false);
                            }
                            break;
                        case "CheckBoxList":
                            CheckBoxList chkList = (CheckBoxList)control;
                            // Ticked values are joined with '|' and the trailing separator
                            // removed: ticks on 'a' and 'c' give 'a|', then 'a|c|' and finally
                            // 'a|c'. With nothing ticked the result is an empty string, which
                            // SetDataRow keeps as '' in a string column.
                            val = "";
                            foreach (ListItem item in chkList.Items)
                            {
                                if (item.Selected)
                                {
                                    val += item.Value + "|";
                                }
                            }

                            val = val.TrimEnd('|');

                            this.SetDataRow(column.ColumnName, val);
                            break;
                        case "RadioButtonList":

                            RadioButtonList radioList = (RadioButtonList)control;
                            val = radioList.SelectedValue;

                            this.SetDataRow(column.ColumnName, val);
                            break;
                        case "CMSImageSelector":
                            this.SetDataRow(column.ColumnName, ((CMSImageSelector)control).ImagePath);
                            break;
                        case "CMSUploader":
                            // The uploader writes the fixed file columns instead of its own
                            // column, and FileBinary is written only when the uploader holds a
                            // non-null binary, so a null leaves the stored binary as it was.
                            this.SetDataRow("FileName", ((CMSUploader)control).FileName);
                            this.SetDataRow("FileExtension", ((CMSUploader)control).FileExtension);
                            this.SetDataRow("FileMimeType", ((CMSUploader)control).FileMimeType);
                            this.SetDataRow("FileSize", ((CMSUploader)control).FileSize);
                            if (((CMSUploader)control).FileBinary != null)
                            {
                                this.SetDataRow("FileBinary", ((CMSUploader)control).FileBinary);
                            }
                            break;
                        case "DropDownList":
                            // An empty selected value is stored as DBNull rather than an empty
                            // string, whatever the column type.
                            if (Convert.ToString(((DropDownList)control).SelectedValue) + "" == "")
                            {
                                this.SetDataRow(column.ColumnName, DBNull.Value);
                            }
                            else
                            {
                                this.SetDataRow(column.ColumnName, ((DropDownList)control).SelectedValue);
                            }
                            break;
                        case "DateTimePicker":

                            // MinValue from the picker means no date and is stored as DBNull; any
                            // other value is stored as the DateTime.
                            if (emptyDate == ((DateTimePicker)control).SelectedDateTime)
                            {
                                this.SetDataRow(column.ColumnName, DBNull.Value);
                            }
                            else
                            {
                                this.SetDataRow(column.ColumnName, ((DateTimePicker)control).SelectedDateTime);
                            }
                            break;
                        case "HtmlInputFile":
                            // Save file
                            HtmlInputFile fileUploader = (HtmlInputFile)control;
                            // A file is written to disk only when a file name was posted;
                            // otherwise the column keeps its previous path.
                            String fileName = "";

                            if (fileUploader.PostedFile.FileName != "")
                            {
                                // Get node
                                node = GetFormXMLDoc().SelectSingleNode("form/field[@column='" + column.ColumnName + "']");

                                // Get upload path within application
                                string virtualPath = node.SelectSingleNode("settings/virtualUploadDirectoryPath").InnerXml;
                                // The field node whose column attribute equals this column
                                // supplies settings/virtualUploadDirectoryPath; below, that path
                                // is split into rootPart, which is mapped with MapPath, and the
                                // remaining folder path.
                                string rootPart = null;

                                // Stip name of the application
                                if (virtualPath != "")
                                {
                                    if (!virtualPath.EndsWith("/"))
                                    {
                                        virtualPath += "/";
                                    }

                                    virtualPath = virtualPath.Replace('/', '\\');

                                    if (virtualPath.StartsWith("\\") && virtualPath != "\\")
                                    {
                                        rootPart = virtualPath.Substring(0, virtualPath.IndexOf('\\', 1));
                                        virtualPath = virtualPath.Substring(virtualPath.IndexOf('\\', 1));
                                    }
                                    else
                                    {
                                        // Without a leading separator the first segment is the
                                        // root: 'uploads/docs' gives rootPart 'uploads' and folder
                                        // '\docs\'.
                                        rootPart = virtualPath.Substring(0, virtualPath.IndexOf('\\'));
                                        virtualPath = virtualPath.Substring(virtualPath.IndexOf('\\'));
                                    }
                                }


                                // Get file name from posted file
                                string newFileName = null;
                                // Only the last segment of the client file name is kept, splitting
                                // on both '\' and '/', so 'C:\pics\Logo.png' becomes 'Logo.png'.
                                newFileName = fileUploader.PostedFile.FileName.Split('\\', '/')[fileUploader.PostedFile.FileName.Split('\\', '/').GetUpperBound(0)].Trim();

                                // Create image full path
                                string newFilePath = null;
                                newFilePath = virtualPath + newFileName;
                                newFilePath = newFilePath.Replace('/', '\\');

                                string extension = "";
                                // The extension is split off at the last dot so a number can be
                                // inserted before it; a name without a dot gets an empty
                                // extension.
                                if (newFilePath.LastIndexOf('.') >= 0)
                                {
                                    extension = newFilePath.Substring(newFilePath.LastIndexOf("."));
                                    newFilePath = newFilePath.Substring(0, newFilePath.LastIndexOf("."));
                                }

                                // The physical path is the mapped root, with any trailing
                                // backslash removed, plus the folder and base name, for example
                                // the mapped MyApp folder followed by 'uploads\Logo'.
                                string fullPath = HttpContext.Current.Server.MapPath(rootPart).TrimEnd('\\') + "\\" + newFilePath.TrimStart('\\');

                                // Test if file with unique name already exists in the target directory
                                if (File.Exists(fullPath + extension))
                                {
                                    // If yes, create unique file name and path
                                    fullPath += "_1";
                                    // An existing file is not reused: if Logo.png exists, the name
                                    // becomes Logo_1, and the loop below replaces the text after
                                    // the last '_' with 2, 3 and so on until a free name such as
                                    // Logo_2.png is found.
                                    newFilePath += "_1";
                                }

                                int j = 2;

                                while (File.Exists(fullPath + extension))
                                {
                                    fullPath = fullPath.Substring(0, fullPath.LastIndexOf('_')) + "_" + Convert.ToString(j);
                                    newFilePath = newFilePath.Substring(0, newFilePath.LastIndexOf('_')) + "_" + Convert.ToString(j);
                                    j += 1;
                                }


                                fullPath += extension;
                                newFilePath += extension;

                                try
                                {
                                    // save the physical file to the disk: 
                                    DirectoryHelper.EnsureDiskPath(fullPath, HttpContext.Current.Server.MapPath("~"));
                                    // EnsureDiskPath is given the target file and the application
                                    // root before the posted file is saved under the chosen name.
                                    fileUploader.PostedFile.SaveAs(fullPath);
                                }
                                catch (Exception ex)
                                {
                                    errorLbl.Text += " " + ex.Message;
                                    validationOK = false;
                                    // The exception message is appended to errorLbl and
                                    // validationOK is cleared, so this column gets no path, and
                                    // the method returns after the column loop without raising
                                    // OnAfterSave.
                                    break;
                                }

                                // The stored value is the site-relative URL with forward slashes,
                                // for example '/MyApp/uploads/Logo_2.png', which LoadData later
                                // uses as both the link target and its text.
                                fileName = (rootPart + newFilePath).Replace('\\', '/');

                                // Show newline
                                LiteralControl lblTemp = (LiteralControl)this.FindControl(column.ColumnName + "_newline");
                                if (lblTemp != null)
                                {
                                    // The line break and link created by LoadData are updated in
                                    // place, so the new file shows after this postback without
                                    // another LoadData.
                                    lblTemp.Visible = true;
                                }

                                // Show last uploaded fileNext
                                HtmlAnchor link = (HtmlAnchor)this.FindControl(column.ColumnName + "_lastUploadedFile");
                                if (link != null)
                                {
                                    link.HRef = fileName;
                                    link.InnerText = fileName;
                                    link.Disabled = false;
                                }

                                this.SetDataRow(column.ColumnName, fileName);
                            }

                            break;
                        default:
                            break;
                    }

                    // Dynamically compiled user controls have runtime type names ending in
                    // '_ascx'; such a control is treated as a SeldaTiaUserControl, and its Value
                    // goes into the matching column.
                    if (control.GetType().Name.Length > 5 && (control.GetType().Name.Substring(control.GetType().Name.Length - 5)).ToLower() == "_ascx")
                    {
                        //apply the value of the control to the column in the datarow
                        this.SetDataRow(column.ColumnName, ((SeldaTiaUserControl)control).Value);

                        // GetOtherValues may return extra column-name and value pairs as rows of a
                        // two-dimensional array; for the two rows Price, 10 and Currency, EUR, the
                        // upper bound of dimension 0 is 1, so the loop writes both pairs.
                        object[,] values = ((SeldaTiaUserControl)control).GetOtherValues();

                        if (values != null)
                        {
                            for (int i = 0; i <= values.GetUpperBound(0); i++)
                            {
                                this.SetDataRow(Convert.ToString(values[i, 0]), values[i, 1]);
                            }
                        }
                    }
                }
            }

            // At this point only a failed file save can have cleared validationOK, and it skips
            // OnAfterSave and the redirect.
            if (!validationOK)
            {
                return;
            }

            // OnAfterSave sees the row with all posted values applied; a handler that sets
            // StopProcessing prevents the redirect.
            if (this.OnAfterSaveEvent != null)
            {
                this.OnAfterSaveEvent.Invoke();
            }

            // Break process if it was set
            if (this.StopProcessing)
            {
                return;
            }

            // Redirect to the urlDocnextpage
            if (redirectUrlAfterSave != null && Convert.ToString(redirectUrlAfterSave) + "" != "")
            {
                // The redirect happens only for a non-empty URL; the button handler passes an
                // empty string, so clicking OK never redirects.
                this.Context.Response.Redirect(redirectUrlAfterSave);
            }
        }

        #endregion


        #region "Methods (protected)"

        /// <summary>
        /// ASP.NET calls this when the child controls are needed, including early on a postback, so
        /// the form is rebuilt from DataRow before the OK click is dispatched; DataRow must
        /// therefore be set by then. The click handler is attached here rather than in LoadData, so
        /// repeated LoadData calls add no duplicate handlers.
        /// </summary>
        protected override void CreateChildControls()
        {
            this.LoadData(this.DataRow);

            // Call SaveDataClick on save data
            this.btnOK.Click += new EventHandler(this.SaveDataClick);
        }

        protected override void OnPreRender(EventArgs e)
        {
            // In a disabled form the OK button is disabled, and so are the child controls of the
            // listed types; the editors were handled when they were built.
            btnOK.Enabled = this.Enabled;
            if (!this.Enabled)
            {
                // Only the top-level Controls collection is scanned, which is where LoadData adds
                // every field control.
                foreach (Control ctrl in this.Controls)
                {
                    if (ctrl is DropDownList)
                    {
                        ((DropDownList)ctrl).Enabled = false;
                    }
                    else if (ctrl is TextBox)
                    {
                        ((TextBox)ctrl).Enabled = false;
                    }
                    else if (ctrl is DateTimePicker)
                    {
                        ((DateTimePicker)ctrl).Enabled = false;
                    }
                    else if (ctrl is CMSUploader)
                    {
                        ((CMSUploader)ctrl).Enabled = false;
                    }
                    else if (ctrl is CMSImageSelector)
                    {
                        ((CMSImageSelector)ctrl).Enabled = false;
                    }
                    else if (ctrl is CheckBox)
                    {
                        ((CheckBox)ctrl).Enabled = false;
                    }
                    else if (ctrl is HtmlInputFile)
                    {
                        ((HtmlInputFile)ctrl).Disabled = true;
                    }
                    else if (ctrl is CheckBoxList)
                    {
                        ((CheckBoxList)ctrl).Enabled = false;
                    }
                    else if (ctrl is RadioButtonList)
                    {
                        ((RadioButtonList)ctrl).Enabled = false;
                    }
                }
            }
        }

        protected override void Render(HtmlTextWriter output)
        {
            // If there's no page then we at least want the control name put out.
            if (this.Context == null)
            {
                // Without an HTTP context, as on a design surface, only a placeholder text is
                // written.
                output.Write("BasicForm Control");
            }
            else
            {
                base.Render(output);
            }
        }

        #endregion


        #region "Constructor"

        /// <summary>
        /// Constructor
        /// </summary>
        public BasicForm()
            : base()
        {
            // Initialize controls
            this.InitializeControls();
            // Both constructors create btnOK before anything else, because LoadData and
            // CreateChildControls both use it.
            this.StopProcessing = false;
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="dataRowValue">Datarow object holding the data to be presented in the form.</param>
        public BasicForm(DataRow dataRowValue)
            : base()
        {
            // Initialize controls
            this.InitializeControls();
            // This overload also sets DataRow, which records the row's DataSet as well.
            this.DataRow = dataRowValue;
            this.StopProcessing = false;
        }

        #endregion


        #region "Methods (internal)"

        /// <summary>
        /// Initializes the control.
        /// </summary>
        protected void InitializeControls()
        {
            this.btnOK = new Button();
            this.btnOK.ID = "btnOK";
            // CausesValidation is off, so page validators do not block the click; SaveData
            // performs its own checks.
            this.btnOK.CausesValidation = false;
            // The caption is looked up by key through ResMan.
            this.btnOK.Text = ResMan.GetString("BasicForm.OK");
            // Save data
            this.btnOK.CssClass = "FormButton";
        }


        /// <summary>
        /// Initializes and/or loads the Document XML object
        /// We use XML DOM interface rather than the XmlDataDocument for 
        /// faster data access and writing. Because we don't need to 
        /// explicitly keep the document synchronized and can use the
        /// node API and Append API to create XmlNodes on the fly we
        /// don't need the heavier XmlDataDocument.
        /// </summary>
        protected System.Xml.XmlDocument GetFormXMLDoc()
        {
            // The parsed document lives only for the current request; an empty document is filled
            // from the FormXML string in ViewState on the first call. Null is returned when
            // FormXML is empty, so FormXML must be set before LoadData or SaveData.
            if (this.form == null)
            {
                this.form = new XmlDocument();
            }

            if (this.form.OuterXml + "" == "")
            {
                if (Convert.ToString(this.ViewState["FormXML"]) + "" != "")
                {
                    this.form.LoadXml(Convert.ToString(this.ViewState["FormXML"]));
                    return this.form;
                }

                return null;
            }
            return this.form;
        }


        /// <summary>
        /// Gets the value of the specified form field attribute.
        /// </summary>
        /// <param name="node">XML form definition of the specified form field.</param>
        /// <param name="attributeName">Name of the attribute to retrieve.</param>
        protected string GetAttributeValue(XmlNode node, string attributeName)
        {
            // A missing node and a missing attribute both yield an empty string, never null, so
            // callers can call ToLower or compare without null checks.
            if (node == null)
            {
                return "";
            }
            if (node.Attributes[attributeName] == null)
            {
                return "";
            }
            return node.Attributes[attributeName].Value;
        }


        /// <summary>
        /// Event that occurs when save is requested from the control internally.        
        /// </summary>
        ///<param name="sender">Sender object</param>
        ///<param name="e">Event arguments</param>
        protected void SaveDataClick(object sender, System.EventArgs e)
        {
            // The button path saves without redirecting, because it passes an empty URL.
            this.SaveData("");
        }


        /// <summary>
        /// Sets specified column of the data row.
        /// </summary>
        protected void SetDataRow(string columnName, object value)
        {
            DataRow dr = null;
            dr = this.DataRow;
            //if the value is a string and the corresponding datarow column is a string, set the column value.

            if (value != null)
            {
                // Strings go into string columns as they are, even when empty; an empty string for
                // any other column type becomes DBNull, and null becomes DBNull. For example, ''
                // into an Int32 column stores DBNull, while '' into a string column stores ''.
                // Other values are assigned directly, and DataRow converts them or throws if it
                // cannot.
                if (dr.Table.Columns[columnName].DataType.FullName.ToLower() == "system.string" & value.GetType().FullName.ToLower() == "system.string")
                {
                    dr[columnName] = value;
                }
                else if (value.GetType().FullName.ToLower() == "system.string" && Convert.ToString(value) + "" == "")
                {
                    dr[columnName] = DBNull.Value;
                }
                else
                {
                    dr[columnName] = value;
                }
            }
            else
            {
                dr[columnName] = DBNull.Value;
            }

            // Reassigning the row through the property refreshes both mDataRow and mDataSet.
            this.DataRow = dr;
        }


        /// <summary>
        /// Gets the data row value (from the data row of the form)
        /// </summary>
        /// <param name="formNode">XML form definition of the specified form field.</param>
        protected object GetDataRowValue(XmlNode formNode)
        {
            // The column comes from the field's column attribute, and DBNull is returned as null,
            // which is what the insert-mode default checks in LoadData test for.
            object value = null;
            value = this.DataRow[this.GetAttributeValue(formNode, "column")];
            if (value == System.DBNull.Value)
            {
                return null;
            }
            return value;
        }


        /// <summary>
        /// Gets the data row value from the data row of the form
        /// </summary>
        /// <param name="columnName">Name of the column inside the datarow</param>
        protected object GetDataRowValue(string columnName)
        {
            // The same DBNull-to-null rule applies for fixed column names, which the upload field
            // uses.
            object value = null;
            value = this.DataRow[columnName];
            if (value == System.DBNull.Value)
            {
                return null;
            }
            return value;
        }

        #endregion


        #region "Event properties"

        /// <summary>
        /// Occurs when validation fails.
        /// </summary>
        public event OnValidationFailedEventHandler OnValidationFailed
        {
            add
            {
                // The custom accessors store handlers in the private delegate fields declared near
                // the top, so the raising code can test those fields for null and invoke them
                // directly; every event below follows this pattern.
                this.OnValidationFailedEvent = (OnValidationFailedEventHandler)Delegate.Combine(this.OnValidationFailedEvent, value);
            }
            remove
            {
                this.OnValidationFailedEvent = (OnValidationFailedEventHandler)Delegate.Remove(this.OnValidationFailedEvent, value);
            }
        }

        /// <summary>
        /// Occurs when checking for permissions.
        /// </summary>
        public event OnCheckPermissionsEventHandler OnCheckPermissions
        {
            add
            {
                this.OnCheckPermissionsEvent = (OnCheckPermissionsEventHandler)Delegate.Combine(this.OnCheckPermissionsEvent, value);
            }
            remove
            {
                this.OnCheckPermissionsEvent = (OnCheckPermissionsEventHandler)Delegate.Remove(this.OnCheckPermissionsEvent, value);
            }
        }

        /// <summary>
        /// Occurs before data is loaded into the form.
        /// </summary>
        public event OnBeforeDataLoadEventHandler OnBeforeDataLoad
        {
            add
            {
                this.OnBeforeDataLoadEvent = (OnBeforeDataLoadEventHandler)Delegate.Combine(this.OnBeforeDataLoadEvent, value);
            }
            remove
            {
                this.OnBeforeDataLoadEvent = (OnBeforeDataLoadEventHandler)Delegate.Remove(this.OnBeforeDataLoadEvent, value);
            }
        }

        /// <summary>
        /// Occurs after data was loaded into the form.
        /// </summary>
        public event OnAfterDataLoadEventHandler OnAfterDataLoad
        {
            add
            {
                this.OnAfterDataLoadEvent = (OnAfterDataLoadEventHandler)Delegate.Combine(this.OnAfterDataLoadEvent, value);
            }
            remove
            {
                this.OnAfterDataLoadEvent = (OnAfterDataLoadEventHandler)Delegate.Remove(this.OnAfterDataLoadEvent, value);
            }
        }

        /// <summary>
        /// Occurs before the form data is validated.
        /// </summary>
        public event OnBeforeValidateEventHandler OnBeforeValidate
        {
            add
            {
                this.OnBeforeValidateEvent = (OnBeforeValidateEventHandler)Delegate.Combine(this.OnBeforeValidateEvent, value);
            }
            remove
            {
                this.OnBeforeValidateEvent = (OnBeforeValidateEventHandler)Delegate.Remove(this.OnBeforeValidateEvent, value);
            }
        }

        /// <summary>
        /// Occurs after the form data is validated.
        /// </summary>
        public event OnAfterValidateEventHandler OnAfterValidate
        {
            add
            {
                this.OnAfterValidateEvent = (OnAfterValidateEventHandler)Delegate.Combine(this.OnAfterValidateEvent, value);
            }
            remove
            {
                this.OnAfterValidateEvent = (OnAfterValidateEventHandler)Delegate.Remove(this.OnAfterValidateEvent, value);
            }
        }

        /// <summary>
        /// Occurs before the form data is saved to the data tow.
        /// </summary>
        public event OnBeforeSaveEventHandler OnBeforeSave
        {
            add
            {
                this.OnBeforeSaveEvent = (OnBeforeSaveEventHandler)Delegate.Combine(this.OnBeforeSaveEvent, value);
            }
            remove
            {
                this.OnBeforeSaveEvent = (OnBeforeSaveEventHandler)Delegate.Remove(this.OnBeforeSaveEvent, value);
            }
        }

        /// <summary>
        /// Occurs after the form data is saved to the data tow.
        /// </summary>
        public event OnAfterSaveEventHandler OnAfterSave
        {
            add
            {
                this.OnAfterSaveEvent = (OnAfterSaveEventHandler)Delegate.Combine(this.OnAfterSaveEvent, value);
            }
            remove
            {
                this.OnAfterSaveEvent = (OnAfterSaveEventHandler)Delegate.Remove(this.OnAfterSaveEvent, value);
            }
        }
        #endregion


        #region "Properties"

        protected override HtmlTextWriterTag TagKey
        {
            get
            {
                // The control's outer element is a div when CMSControlElement is 'div' (trimmed,
                // any case) and a span otherwise.
                if (ConfigurationManager.AppSettings["CMSControlElement"] != null && ConfigurationManager.AppSettings["CMSControlElement"].ToLower().Trim() == "div")
                {
                    return HtmlTextWriterTag.Div;
                }

                return HtmlTextWriterTag.Span;
            }
        }

        /// <summary>
        /// CMSDesk virtual path
        /// </summary>
        private string CmsDeskPath
        {
            get
            {
                // cache CMSDeskPath value
                if (this.mCMSDeskPath == null)
                {
                    // The raw configured path is cached on first use; an empty setting falls back
                    // to '~/cmsdesk', and trailing slashes are removed because callers append
                    // '/folder' themselves. For '~/admin/' and an application at '/site', the
                    // result is '/site/admin'.
                    this.mCMSDeskPath = ConfigurationManager.AppSettings["CMSDeskVirtualPath"];

                    if (this.mCMSDeskPath + "" == "")
                    {
                        this.mCMSDeskPath = "~/cmsdesk";
                    }

                    // Ensure that CMSDeskPath doesn't end with '/' (it adds '/' itself)
                    if (this.mCMSDeskPath.EndsWith("/"))
                    {
                        this.mCMSDeskPath = this.mCMSDeskPath.TrimEnd('/');
                    }
                }

                // Return asp.net suitable path
                return this.ResolveUrl(this.mCMSDeskPath);
            }
        }

        /// <summary>
        /// HTML Area toolbar set name
        /// </summary>
        public string HtmlAreaToolbar
        {
            // Null or empty leaves the FCKeditor toolbar at its default; the value is not kept in
            // ViewState, so it must be set on every request.
            get
            {
                return this.mHtmlAreaToolbar;
            }
            set
            {
                this.mHtmlAreaToolbar = value;
            }
        }

        #endregion


        #region "Invokations"
        /// <summary>
        /// Invokes OnCheckPermissions event out of BasicForm
        /// </summary>
        /// <remarks>
        /// Called by uploader
        /// </remarks>
        protected void InvokeOnCheckPermissions()
        {
            // This method is handed to each CMSUploader as its permission hook, so the uploader
            // raises the same OnCheckPermissions handlers as a save; StopProcessing is not checked
            // here.
            if (this.OnCheckPermissionsEvent != null)
            {
                this.OnCheckPermissionsEvent.Invoke();
            }
        }
        #endregion

    }
}
