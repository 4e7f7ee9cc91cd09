/*
 * A web control that displays a data-entry form for one named form definition and saves an
 * inserted or edited record to that form's table. CreateChildControls reads the layout config from
 * the metadata folder. It loads either an empty row built from schema.config (insert) or the
 * stored row for ItemID (update), then hosts a BasicForm between error and info labels.
 * BasicForm's validation, permission and after-save events are routed back here, and SaveDataToDB
 * writes the record. Afterwards it may email the values and attachments, then redirects, shows a
 * message, rebuilds the form or switches to update mode. Page handlers cancel steps by setting
 * StopProcessing, while FormMode, FormName, ItemID and the editor folder persist in ViewState
 * across postbacks.
 */
using System;
using System.Data;
using System.ComponentModel;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.Xml;
using System.IO;
using System.Web.Mail;
using System.Text;
using System.Configuration;

using Kentico.CMS.DataEngine;
using Kentico.CMS.MetadataEngine;
using Kentico.DirectoryUtilities;
using Kentico.LicenseProvider;

namespace Kentico.CMS.Form
{
    /// <summary>
    /// BizForm: The form allows you to create and edit records of a form's database table.
    /// </summary>
    [ParseChildren(true)]    
    public class BizForm : WebControl, INamingContainer
    {
        #region "Events"

        /// <summary>
        /// Every handler takes no arguments, so the only way a handler can steer this control is by
        /// setting StopProcessing.
        /// </summary>
        public delegate void OnAfterDataLoadEventHandler();
        public delegate void OnAfterSaveEventHandler();
        public delegate void OnAfterValidateEventHandler();
        public delegate void OnBeforeDataLoadEventHandler();
        public delegate void OnBeforeSaveEventHandler();
        public delegate void OnBeforeValidateEventHandler();
        public delegate void OnCheckPermissionsEventHandler();
        public delegate void OnSaveFailedEventHandler();
        public delegate void OnValidationFailedEventHandler();

        /// <summary>
        /// Raised in CreateChildControls around loading the row, and in SaveDataToDB around
        /// permission checks and saving; validation events are relayed from the hosted BasicForm.
        /// </summary>
        public event OnBeforeDataLoadEventHandler OnBeforeDataLoad;
        public event OnAfterDataLoadEventHandler OnAfterDataLoad;
        public event OnBeforeValidateEventHandler OnBeforeValidate;
        public event OnAfterValidateEventHandler OnAfterValidate;
        public event OnBeforeSaveEventHandler OnBeforeSave;
        public event OnAfterSaveEventHandler OnAfterSave;
        public event OnSaveFailedEventHandler OnSaveFailed;
        public event OnValidationFailedEventHandler OnValidationFailed;
        public event OnCheckPermissionsEventHandler OnCheckPermissions;

        #endregion


        #region "Variables"

        /// <summary>
        /// Filled by GetFormXML during a save and then read to find field captions and upload
        /// fields for the notification email.
        /// </summary>
        protected XmlDocument FormXml;
        BasicForm mBasicForm = null;
        GeneralConnection mGeneralConnection = null;
        /// <summary>
        /// Held only in a field, not in ViewState, so it is false again at the start of every
        /// request.
        /// </summary>
        protected bool mStopProcessing = false;
        #endregion
        

        #region "Contructors"

        /// <summary>
        /// Constructor.
        /// </summary>
        public BizForm() 
            : base()
        {
            // Context is null in the designer, so the product-code check runs only in a live
            // request; when it matches "CX" the control cannot be constructed at all.
            if ((this.Context != null) && (Kentico.LicenseProvider.LicenseManager.GetProductCode() == "CX"))
            {
                throw new Exception("The BizForms module is not available in the Express Edition.");
            }
        }

        #endregion


        #region "Private methods"

        /// <summary>
        /// Builds a one-row table from the form's schema.config so that insert mode has a row for
        /// BasicForm to fill.
        /// </summary>
        private DataRow GetEmptyDataRow()
        {
            DataSet ds = new DataSet();
            string filePath = this.Page.MapPath(ConfigurationManager.AppSettings["CMSMetadataFolder"] + @"/BizForms/" + FormName + "/schema.config");

            // When the schema file is missing, null is returned and BasicForm is created with no
            // data row.
            if (File.Exists(filePath))
            {
                ds.ReadXmlSchema(filePath);
                int i = 0;
                object[] o = new object[ds.Tables[0].Columns.Count];
                for (i = 0; i <= ds.Tables[0].Columns.Count - 1; i++)
                {
                    DataColumn dc = ds.Tables[0].Columns[i];
                    // Nulls are allowed on every column so the all-null row can be added without
                    // breaking non-null constraints from the schema.
                    dc.AllowDBNull = true;
                    o[i] = null;
                }
                // create an empty panel of insert values
                ds.Tables[0].Rows.Add(o);
                // return the empty panel of insert values
                return ds.Tables[0].Rows[0];
            }
            else
            {
                return null;
            }
        }


        /// <summary>
        /// Sends a e-mail.
        /// </summary>
        /// <param name="from">Sender</param>
        /// <param name="to">Recipient</param>
        /// <param name="subject">Subject</param>
        /// <param name="messageText">Message</param>
        /// <param name="attachements">Attachments (comma delimited paths)</param>
        private static void SendMessage(string from, string to, string subject, string messageText, string attachements)
        {
            // The body is sent as UTF-8 HTML, which is why SaveDataToDB HTML-encodes the field
            // values it puts into it.
            MailMessage message = new MailMessage();
            message.From = from;
            message.To = to;
            message.Subject = subject;
            message.BodyFormat = MailFormat.Html;
            message.Body = messageText;
            message.BodyEncoding = System.Text.Encoding.UTF8;

            // add some attachements
            if ((attachements != null) && (attachements + "" != ""))
            {
                string mAttach = attachements;
                // Each comma-separated part becomes one attachment; SaveDataToDB builds this
                // string from server-mapped file paths.
                foreach (string fName in mAttach.Split(new char[] { ',' }))
                {
                    MailAttachment mAttachment = new MailAttachment(fName);
                    message.Attachments.Add(mAttachment);
                }
            }

            // send message
            SmtpMail.SmtpServer = ConfigurationManager.AppSettings["CMSSMTPServer"];
            // Add user authentication
            if ((ConfigurationManager.AppSettings["CMSSMTPServerUser"] != null) && (ConfigurationManager.AppSettings["CMSSMTPServerUser"].Trim() != ""))
            {

            // These CDO fields select sending over the network port with basic authentication, and
            // are set only when a non-blank SMTP user is configured.
            message.Fields["http://schemas.microsoft.com/cdo/configuration/sendusing"] = 2;
            message.Fields["http://schemas.microsoft.com/cdo/configuration/smtpauthenticate"] = 1;
            message.Fields["http://schemas.microsoft.com/cdo/configuration/sendusername"] = ConfigurationManager.AppSettings["CMSSMTPServerUser"];
            message.Fields["http://schemas.microsoft.com/cdo/configuration/sendpassword"] = ConfigurationManager.AppSettings["CMSSMTPServerPassword"];
            }
            // SmtpMail.SmtpServer is static, so the server set just above applies to every send in
            // the application.
            SmtpMail.Send(message);
        }


        /// <summary>
        /// Creates control children.
        /// </summary>
        protected override void CreateChildControls()
        {
            DataRow data = null;
            XmlDocument xml = new XmlDocument();

            // Configuration
            string configFilePath = this.Page.MapPath(ConfigurationManager.AppSettings["CMSMetadataFolder"] + @"/BizForms/" + FormName + "/Forms/default.config");
            // Exit if configuration does not exist
            if (!File.Exists(configFilePath))
            {
                // With no config file, no labels or form are created, so BasicForm stays null and
                // no save can be triggered.
                return;
            }

            // OnBeforeDataLoad event
            if (OnBeforeDataLoad != null)
            {
                OnBeforeDataLoad();
            }
            // mBasicForm is still null here on the first build, so a cancel from OnBeforeDataLoad
            // only passes the flag on when a form exists. After a rebuild, the flag goes
            // to the form from the previous build.
            if (StopProcessing)
            {
                if (this.BasicForm != null)
                {
                    this.BasicForm.StopProcessing = true;
                }
                return;
            }

            // Initialize
            xml.Load(configFilePath);

            // Insert mode starts from the empty schema row; update mode loads the stored record
            // for ItemID and refuses to continue if it is missing.
            switch (FormMode)
            {
                case FormModeEnum.Insert: // INSERT
                    {
                        // get empty datarow
                        data = GetEmptyDataRow();

                    } break;
                case FormModeEnum.Update: // UPDATE
                    {
                        // get existing datarow
                        DataClass dcInfo = new DataClass("BizForms." + FormName, ItemID, GeneralConnection);
                        if (!dcInfo.IsEmpty())
                        {
                            data = dcInfo.DataRow;
                        }
                        else
                        {
                            throw new Exception("Form content which is intended to update does not exist.");
                        }
                    } break;
            }

            // The row given here is the one SaveDataToDB later reads values from, so both must
            // share the same columns.
            mBasicForm = new BasicForm(data);
            mBasicForm.Enabled = Enabled;

            mBasicForm.IsInsertMode = (FormMode == FormModeEnum.Insert);
            mBasicForm.FreeTextBoxSupportFolder = FreeTextBoxSupportFolder;
            // Selects the editor toolbar set named "BizForm" for HTML fields.
            mBasicForm.HtmlAreaToolbar = "BizForm";
            mBasicForm.GeneralConnection = GeneralConnection;
            // The form is laid out from the config file's XML text, while GetFormXML reads the
            // same file again at save time.
            mBasicForm.FormXML = xml.OuterXml;

            // The IDs of both labels are looked up later by FindControl, so renaming them breaks
            // the error and info messages.
            Label lblErrorLabel = new Label();
            lblErrorLabel.ID = "lblErrorLabel";
            lblErrorLabel.CssClass = "EditingFormErrorLabel";
            lblErrorLabel.Text = "";


            Label lblInfoLabel = new Label();
            lblInfoLabel.ID = "lblInfoLabel";
            lblInfoLabel.CssClass = "EditingFormInfoLabel";
            lblInfoLabel.Text = "";

            // Event handlers
            mBasicForm.OnAfterSave += new BasicForm.OnAfterSaveEventHandler(SaveDataToDB);
            // Saving is chained to BasicForm's after-save event, and the other handlers only relay
            // BasicForm's events to this control's own events.
            mBasicForm.OnBeforeValidate += new BasicForm.OnBeforeValidateEventHandler(InvokeOnBeforeValidateEvent);
            mBasicForm.OnAfterValidate += new BasicForm.OnAfterValidateEventHandler(InvokeOnAfterValidateEvent);
            mBasicForm.OnValidationFailed += new BasicForm.OnValidationFailedEventHandler(InvokeOnValidationFailedEvent);
            mBasicForm.OnCheckPermissions += new BasicForm.OnCheckPermissionsEventHandler(InvokeOnCheckPermissions);


            // Added in this order, the error and info labels render above the form.
            this.Controls.Add(lblErrorLabel);
            this.Controls.Add(lblInfoLabel);
            this.Controls.Add(mBasicForm);

            if (OnAfterDataLoad != null)
            {
                OnAfterDataLoad();
            }
            // A handler of OnAfterDataLoad can cancel here; the form is already built, so the flag
            // is passed to it.
            if (StopProcessing)
            {
                this.BasicForm.StopProcessing = true;
                return;
            }
        }

        protected void InvokeOnBeforeValidateEvent()
        {
            if (OnBeforeValidate != null)
            {
                OnBeforeValidate();
            }
        }

        protected void InvokeOnAfterValidateEvent()
        {
            if (OnAfterValidate != null)
            {
                OnAfterValidate();
            }
        }

        protected void InvokeOnCheckPermissions()
        {
            if (OnCheckPermissions != null)
            {
                OnCheckPermissions();
            }

        }
        /// <summary>
        /// The localized validation message is set before the event fires, so a handler may replace
        /// it.
        /// </summary>
        protected void InvokeOnValidationFailedEvent()
        {
            Label lblErrorLabel = (Label)this.FindControl("lblErrorLabel");

            if (lblErrorLabel != null)
            {
                lblErrorLabel.Text = ResMan.GetString("BizForm.ErrorValidationError");
            }
            if (OnValidationFailed != null)
            {
                OnValidationFailed();
            }

        }
        /// <summary>
        /// Render control to HTTP stream.
        /// </summary>
        protected override void Render(HtmlTextWriter output)
        {
            // In the designer there is no request context, so a plain placeholder text is drawn
            // instead of the form.
            if (this.Context == null)
            {
                output.Write("BizForm Control");
                return;
            }

            base.Render(output);
        }


        /// <summary>
        /// Save data to the database.
        /// </summary>
        protected void SaveDataToDB()
        {
            // These labels exist whenever this runs, because it is only attached to BasicForm's
            // event and BasicForm is added together with the labels.
            Label lblErrorLabel = (Label)this.FindControl("lblErrorLabel");
            Label lblInfoLabel = (Label)this.FindControl("lblInfoLabel");
            lblErrorLabel.Text = "";
            lblInfoLabel.Text = "";

            // OnCheckPermissions event
            if (OnCheckPermissions != null)
            {
                // Permissions are checked before OnBeforeSave; cancelling at either point returns
                // before anything is written.
                OnCheckPermissions();
            }

            if (StopProcessing)
            {
                this.BasicForm.StopProcessing = true;
                return;
            }

            // OnBeforeSave event
            if (OnBeforeSave != null)
            {
                OnBeforeSave();
            }

            // if event canceled -> exit
            if (StopProcessing)
            {
                this.BasicForm.StopProcessing = true;
                return;
            }

            try
            {
                GeneralConnection connection = GeneralConnection;

                DataSet infoDS = null;
                // One parameter row: name in column 0, value in column 1, column 2 left null.
                string[,] p = new string[1, 3];

                p[0, 0] = "@FormName";
                p[0, 1] = FormName;

                // Loads the form's definition record, which holds the item counter, email
                // addresses, redirect and display settings used below.
                infoDS = connection.ExecuteQuery("CMS.BizForm.SelectByFormName", p);

                // A missing definition throws into the catch below, so it shows as a save error on
                // the page and fires OnSaveFailed.
                if (infoDS.Tables[0].Rows.Count == 0)
                {
                    throw new Exception("BizForm \"" + FormName + "\" does not exist.");
                }

                DataClass bizFormInfo = new DataClass("CMS.BizForm", infoDS.Tables[0].Rows[0], connection);
                DataClass bizFormItem = null;

                // insert or update item
                switch (FormMode)
                {
                    case FormModeEnum.Insert: // INSERT
                        {
                            // In insert mode a new empty record object is made; in update mode the
                            // stored one is loaded so the values below overwrite it.
                            bizFormItem = new DataClass("BizForms." + FormName, connection);

                        } break;
                    case FormModeEnum.Update: // UPDATE
                        {
                            // get existing item
                            bizFormItem = new DataClass("BizForms." + FormName, ItemID, connection);
                            if (bizFormItem.IsEmpty())
                            {
                                throw new Exception("Form content which is intended to update does not exist.");
                            }
                        } break;
                }

                // update or insert data
                foreach (DataColumn c in this.mBasicForm.DataRow.Table.Columns)
                {
                    // Every column of the form's row is copied, including any ItemID column.
                    bizFormItem.SetValue(c.ColumnName, this.mBasicForm.DataRow[c.ColumnName]);
                }

                string from = null;
                string to = null;

                switch (FormMode)
                {
                    case FormModeEnum.Insert: // Insert
                        {
                            // The counter is raised in memory first, e.g. 7 becomes 8; it reaches
                            // the database only through the Update inside the transaction.
                            bizFormInfo.SetValue("FormItems", Convert.ToInt32(bizFormInfo.GetValue("FormItems")) + 1);

                            // The new record and the raised counter are committed together; on any
                            // failure both are rolled back and the exception goes to the outer
                            // catch, and the connection is closed either way.
                            connection.DataConnection.Open();
                            connection.DataConnection.BeginTransaction();
                            try
                            {
                                bizFormItem.Insert();
                                bizFormInfo.Update();
                                connection.DataConnection.CommitTransaction();

                                // The email addresses are read only in insert mode, so saving an
                                // existing record never sends a notification.
                                from = Convert.ToString(bizFormInfo.GetValue("FormSendFromEmail"));
                                to = Convert.ToString(bizFormInfo.GetValue("FormSendToEmail"));
                            }
                            catch
                            {
                                connection.DataConnection.RollbackTransaction();
                                throw;
                            }
                            finally
                            {
                                connection.DataConnection.Close();
                            }
                        } break;
                    case FormModeEnum.Update: // Update
                        // The property's ItemID is set last so the update targets the loaded
                        // record whatever value the copied row held.
                        bizFormItem.SetValue("ItemID", ItemID);
                        bizFormItem.Update();
                        break;
                }

                // OnAfterSave event
                if (OnAfterSave != null)
                {
                    // Runs after the data is committed; cancelling here skips the email, the
                    // redirect and the form reset, but does not undo the save.
                    OnAfterSave();
                }

                // if event canceled -> exit
                if (StopProcessing)
                {
                    this.BasicForm.StopProcessing = true;
                    return;
                }

                // get form XML
                this.FormXml = GetFormXML();


                // The form's display name is appended to the localized subject, e.g. "<subject> -
                // Contact".
                string mFormTitle = Convert.ToString(bizFormInfo.GetValue("FormDisplayName"));

                // send e-mail
                if ((from + "" != "") && (to + "" != ""))
                {
                    string subject = ResMan.GetString("BizForm.MessageSubject") + " - " + mFormTitle;
                    StringBuilder sb = new StringBuilder();

                    foreach (DataColumn c in this.mBasicForm.DataRow.Table.Columns)
                    {
                        string ctrlLabel = null;

                        // The item key is skipped, compared case-insensitively, so it never
                        // appears in the email.
                        if (c.ColumnName.ToLower() != "itemid")
                        {
                            // Each other column must have a field node with a fieldcaption
                            // attribute in the form XML; the caption labels the value in the
                            // message.
                            ctrlLabel = this.FormXml.SelectSingleNode(@"/form/field[@column='" + c.ColumnName + @"']").Attributes["fieldcaption"].Value;

                            // Only the value is HTML-encoded; each entry looks like "Name:
                            // value" followed by two HTML line breaks.
                            sb.AppendFormat("{0}:      {1}", ctrlLabel, HttpUtility.HtmlEncode(Convert.ToString(this.mBasicForm.DataRow[c.ColumnName])));
                            sb.Append("<br><br>");
                        }
                    }

                    // attachments
                    string attachements = "";
                    // Only visible upload fields are candidates for attachments, and only when
                    // their sendNotificationEmails setting is exactly "true".
                    XmlNodeList fieldDefList = this.FormXml.SelectNodes(@"/form/field[@visible='true' and @fieldtype='uploadFile']");
                    foreach (XmlNode ctrlDef in fieldDefList)
                    {
                        if (ctrlDef.SelectSingleNode("settings/sendNotificationEmails").InnerXml == "true")
                        {
                            // The column attribute names the row column holding the uploaded
                            // file's virtual path; empty and null values are skipped.
                            object fileValue = this.mBasicForm.DataRow[GetAttributeValue(ctrlDef, "column")];
                            if ((fileValue != DBNull.Value) && (fileValue != null))
                            {
                                string filePath = (string)fileValue;
                                if (filePath + "" != "")
                                {
                                    // Each virtual path is mapped to a physical file and followed
                                    // by a comma, and the last comma is trimmed below.
                                    attachements += HttpContext.Current.Server.MapPath(filePath) + ",";
                                }
                            }
                        }
                    }

                    // For example "C:\a.doc,C:\b.pdf," becomes "C:\a.doc,C:\b.pdf", and an empty
                    // string stays empty, so no attachment is added.
                    attachements = attachements.TrimEnd(new char[] { ',' });

                    SendMessage(from, to, subject, sb.ToString(), attachements);
                }


                // redirect to URL
                string redirectUrl = Convert.ToString(bizFormInfo.GetValue("FormRedirectToUrl"));
                // A redirect URL takes priority over the display text and the clear setting, which
                // are then never reached.
                if (redirectUrl + "" != "")
                {
                    // Response.Redirect ends the request by throwing ThreadAbortException, which
                    // the catch below rethrows so it is not shown as a save error.
                    this.Context.Response.Redirect(redirectUrl);
                    return;
                }

                // redirect to message
                string redirectMessage = Convert.ToString(bizFormInfo.GetValue("FormDisplayText"));
                // With a display text, the text is shown in the info label and the form is hidden
                // for this response.
                if (redirectMessage + "" != "")
                {
                    lblInfoLabel.Text = redirectMessage;
                    this.mBasicForm.Visible = false;
                    return;
                }


                // clear controls
                bool doClear = Convert.ToBoolean(bizFormInfo.GetValue("FormClearAfterSave"));
                // Clearing rebuilds the children in the same FormMode, so an insert form comes
                // back empty for the next entry.
                if (doClear)
                {
                    this.Controls.Clear();
                    CreateChildControls();
                }
                else
                {
                    // update form mode
                    this.ItemID = Convert.ToInt32(bizFormItem.GetValue("ItemID"));
                    // Stored in ViewState, so later postbacks of this page update the record just
                    // inserted instead of inserting another.
                    this.FormMode = FormModeEnum.Update;
                }

            }
            catch (System.Threading.ThreadAbortException)
            {
                // Lets the redirect's thread abort pass through without reaching the generic
                // handler.
                throw;
            }
            catch (Exception ex)
            {
                // The exception text is appended to the localized save error and shown in the
                // error label.
                lblErrorLabel.Text = ResMan.GetString("BizForm.ErrorDuringSave") + " " + ex.Message;

                // OnSaveFailed event
                if (OnSaveFailed != null)
                {
                    OnSaveFailed();
                }
            }
        }


        /// <summary>
        /// Gets Form XML definition. The xml file has priority, if the xml file not exists, it's taken from schema.
        /// </summary>
        private XmlDocument GetFormXML()
        {
            // try get xml definition from file
            XmlDocument xml = null;
            // The config file is preferred; if it is missing or has no field nodes, the definition
            // is generated from the schema and written back to disk, so later saves read the file.
            if (File.Exists(GetFormFilePath()))
            {
                xml = new XmlDocument();
                xml.Load(GetFormFilePath());
            }

            // if no definition defined
            if ((xml == null) || (xml.SelectNodes("/form/field").Count == 0))
            {
                // get from database
                xml = MetadataProvider.GetFormXMLFromSchema("BizForms." + FormName);

                // save to file
                EnsureDiskPath(GetFormFilePath(), GetMetadataPath());
                // Directories under the metadata folder are created first, so the save does not
                // fail on a missing path.
                xml.Save(GetFormFilePath());
            }

            return xml;
        }


        /// <summary>
        /// Gets attribute value.
        /// </summary>
        /// <param name="node">Node</param>
        /// <param name="attributeName">Name of the attribute</param>
        protected string GetAttributeValue(XmlNode node, string attributeName)
        {
            // A missing node or attribute gives an empty string, never null.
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
        /// Create all directories specified in path.
        /// </summary>
        public static void EnsureDiskPath(string path, string startingPath)
        {
            DirectoryHelper.EnsureDiskPath(path, startingPath);
        }


        /// <summary>
        /// Returns path for form file.
        /// </summary>
        private string GetFormFilePath()
        {
            // For a form named "Contact" this is the metadata folder plus
            // "\BizForms\Contact\Forms\default.config", the file CreateChildControls lays the form
            // out from.
            return GetMetadataPath() + @"\BizForms\" + FormName + @"\Forms\default.config";
        }

        /// <summary>
        /// Gets path to folder with metadata.
        /// </summary>
        public static string GetMetadataPath()
        {
            // Uses HttpContext.Current, so it works only while a request is being handled.
            return HttpContext.Current.Server.MapPath(ConfigurationManager.AppSettings["CMSMetadataFolder"]);
        }

        #endregion


        #region "Public properties"

        /// <summary>
        /// Gets form control.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public BasicForm BasicForm
        {
            // Null until CreateChildControls builds the form, and after an early return it stays
            // null.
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
        /// Gets or sets the form mode.
        /// </summary>
        [Category("Behavior"), Description("Form mode - insert or update.")]
        public FormModeEnum FormMode
        {
            // The first read with nothing stored writes Insert into ViewState and returns it.
            get
            {
                // default mode = insert
                if (this.ViewState["FormMode"] == null)
                {
                    this.ViewState["FormMode"] = FormModeEnum.Insert;
                }

                return (FormModeEnum)ViewState["FormMode"];
            }
            set
            {
                this.ViewState["FormMode"] = value;
            }
        }


        /// <summary>
        /// Binded form name.
        /// </summary>
        [Category("Data"), Description("")]
        public string FormName
        {
            get
            {
                // An unset name gives an empty string, which still builds paths such as
                // "/BizForms//Forms/default.config", and that file is then usually absent.
                return Convert.ToString(ViewState["FormName"]);
            }
            set
            {
                ViewState["FormName"] = value;
            }
        }

        /// <summary>
        /// Support folder for the WYSIWYG editor.
        /// </summary>
        [Category("Behavior"), Description("Virtual path to the WYSIWYG editor support folder.")]
        public string FreeTextBoxSupportFolder
        {
            get
            {
                return Convert.ToString(ViewState["FreeTextBoxSupportFolder"]) + "";
            }
            set
            {
                ViewState["FreeTextBoxSupportFolder"] = value;
            }
        }

        /// <summary>
        /// This object holds properties for General database connection.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]        
        public GeneralConnection GeneralConnection
        {
            get
            {
                // Created on first use and then shared by the hosted form, record loading and
                // saving, unless a page sets its own connection.
                if (mGeneralConnection == null)
                {
                    mGeneralConnection = new GeneralConnection();
                }
                return mGeneralConnection;
            }
            set
            {
                mGeneralConnection = value;
            }
        }


        /// <summary>
        /// ID of the edited/viewed Item.
        /// </summary>
        public int ItemID
        {
            get
            {
                // With nothing in ViewState this returns 0.
                return Convert.ToInt32(ViewState["ItemID"]);
            }
            set
            {
                ViewState["ItemID"] = value;
            }
        }


        /// <summary>
        /// If true, the form stops processing.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool StopProcessing
        {
            get
            {
                // Set by page handlers of this control's events; each cancel point copies it to
                // the hosted BasicForm.
                return this.mStopProcessing;
            }
            set
            {
                this.mStopProcessing = value;
            }
        }


        protected override HtmlTextWriterTag TagKey
        {
            get
            {
                // The outer element is a div when the setting reads "div" after trimming, in any
                // letter case; otherwise it is a span.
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
    }
}
