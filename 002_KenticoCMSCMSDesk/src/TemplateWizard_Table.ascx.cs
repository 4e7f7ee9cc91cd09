/*
 * Implements one step of a template wizard that decides where a class's data lives: either in a
 * new database table the user names, or in no table at all. When the custom option is chosen,
 * IsValid checks the table and primary-key names and creates the table with an identity key. It
 * then records the table name in the class settings, stores the table's XML schema and prepares
 * the Forms and Transformations folders. When the container option is chosen, it marks the class
 * as not coupled and raises nextStep. The host sets ClassID and ClassName before IsValid runs;
 * setting ClassName also pre-fills both text boxes, raising fillClassname in between so
 * PKClassName can be supplied first.
 */
namespace Kentico.CMS.CMSDesk {
    using System;
    using System.Data;
    using System.Web;
    using System.Web.UI.WebControls;
    using System.Web.UI.HtmlControls;

    public class TemplateWizard_Table : System.Web.UI.UserControl, ITemplateWizardStep {
        /// <summary>
        /// Raised only from the container branch of IsValid, after the class record has been
        /// updated; the custom-table branch returns true without raising it.
        /// </summary>
        public event nextStepEventHandler nextStep;
        public delegate void nextStepEventHandler();
        /// <summary>
        /// Raised from the ClassName setter after the table name is filled and before the
        /// primary-key name is built from PKClassName, so a handler can set PKClassName at that
        /// moment.
        /// </summary>
        public event fillClassnameEventHandler fillClassname;
        public delegate void fillClassnameEventHandler();

        protected System.Web.UI.WebControls.Label lblError;
        protected System.Web.UI.WebControls.RadioButton radCustom;
        protected System.Web.UI.WebControls.RadioButton radContainer;
        protected System.Web.UI.WebControls.Label lblTableName;
        protected System.Web.UI.WebControls.Label lblPKName;
        protected System.Web.UI.WebControls.TextBox txtTableName;
        protected System.Web.UI.WebControls.TextBox txtPKName;
        private object designerPlaceholderDeclaration;
    
        #region "Page events"
    
        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent() {
            this.Load += new System.EventHandler(Page_Load);
        }
        /// <summary>
        /// Hooks Page_Load before the base initialization runs, so the handler is attached before
        /// the Load phase.
        /// </summary>
        protected override void OnInit(System.EventArgs e) {
            InitializeComponent();
            base.OnInit(e);
        }
        private void Page_Init(object sender, System.EventArgs e) {
            InitializeComponent();
        }
        /// <summary>
        /// Clears the error label on every request, so a message from IsValid shows only on the
        /// response where validation failed.
        /// </summary>
        private void Page_Load(object sender, System.EventArgs e) {
            lblError.Text = "";
            radContainer.Text = ResMan.GetString("TemplateWizard_Table.Container");
            radCustom.Text = ResMan.GetString("TemplateWizard_Table.Custom");
            lblTableName.Text = ResMan.GetString("TemplateWizard_Table.TableName");
            lblPKName.Text = ResMan.GetString("TemplateWizard_Table.PKName");
        }
        #endregion
    
    
        #region "Validation methods"
    
        /// <summary>
        /// Returns false with lblError filled when input is rejected or the table cannot be
        /// created. Returns true after the container update, or once the table, settings, schema
        /// and folders are all in place.
        /// </summary>
        public bool IsValid() {
            // Create a new data class and its underlying database table
            int i = 0;
            string errorMessage = "";
    
            if (radCustom.Checked) {
                // Trim the user-inputted text
                txtTableName.Text = txtTableName.Text.Trim();
                txtPKName.Text = txtPKName.Text.Trim();
    
                // Check for empty fields                      
                if ((txtTableName.Text + "" == "")) {
                    errorMessage = errorMessage + ResMan.GetString("TemplateWizard_Table.ErrorEmptyTableName") + " ";
                }
                // Each character of the forbidden set, which ends with a space, is searched for
                // separately, so a name holding two different forbidden characters appends the
                // message twice. InStr returns a 1-based position, or 0 when absent, hence the > 0
                // test.
                for (i = 0; i <= ".,;'`:/\\*|?\"&%$!-+=()[]{} ".Length - 1; i++) {
                    if (Microsoft.VisualBasic.Strings.InStr(txtTableName.Text, "" + ".,;'`:/\\*|?\"&%$!-+=()[]{} "[i], Microsoft.VisualBasic.CompareMethod.Binary) > 0) {
                        errorMessage = errorMessage + ResMan.GetString("TemplateWizard_Table.ErrorTableNameInvalidCharacter") + ".,;'`:/\\*|?\"&%$!-+=()[]{} . ";
                    }
                }
                for (i = 0; i <= ".,;'`:/\\*|?\"&%$!-+=()[]{} ".Length - 1; i++) {
                    if (Microsoft.VisualBasic.Strings.InStr(txtPKName.Text, "" + ".,;'`:/\\*|?\"&%$!-+=()[]{} "[i], Microsoft.VisualBasic.CompareMethod.Binary) > 0) {
                        errorMessage = errorMessage + ResMan.GetString("TemplateWizard_Table.ErrorPKNameInvalidCharacter") + ".,;'`:/\\*|?\"&%$!-+=()[]{} . ";
                    }
                }
                if ((txtPKName.Text + "" == "")) {
                    errorMessage = errorMessage + ResMan.GetString("TemplateWizard_Table.ErrorEmptyPKName") + " ";
                }
                if ((Microsoft.VisualBasic.Strings.InStr(txtPKName.Text, " ", Microsoft.VisualBasic.CompareMethod.Binary) > 0)) {
                    errorMessage = errorMessage + ResMan.GetString("TemplateWizard_Table.ErrorPKNameWithSpaces") + " ";
                }
                // All checks run before returning, so the user sees every problem at once, and the
                // database is touched only when the message is still empty.
                if (errorMessage + "" != "") {
                    lblError.Text = errorMessage;
                    return false;
                }
                // Ensure table
                string sql = null;
                string dbObjectOwner = "";
                try {
                    sql = null;
                    dbObjectOwner = "";
                    // When the CMSDBObjectOwner setting is non-empty, its trimmed value becomes a
                    // bracketed schema prefix such as [dbo].; otherwise the table is created
                    // without one.
                    if (((string)(System.Configuration.ConfigurationSettings.AppSettings["CMSDBObjectOwner"]) + "" != "")) {
                        dbObjectOwner = "[" + Microsoft.VisualBasic.Strings.Trim(((string)(System.Configuration.ConfigurationSettings.AppSettings["CMSDBObjectOwner"]))) + "].";
                    }
                    // Finish the SQL string
                    sql = "" + "  CREATE TABLE " + dbObjectOwner + "[" + txtTableName.Text + "] (" + "[" + txtPKName.Text + "] [int] IDENTITY (1, 1) NOT NULL, ";
                    // Example: table cms_news, key NewsID and owner dbo give CREATE TABLE
                    // [dbo].[cms_news] ([NewsID] [int] IDENTITY (1, 1) NOT NULL, CONSTRAINT
                    // [PK_cms_news] PRIMARY KEY CLUSTERED ([NewsID])).
                    sql = "" + sql + " CONSTRAINT [PK_" + txtTableName.Text + "] PRIMARY KEY CLUSTERED ([" + txtPKName.Text + "])) ";
    
                    Kentico.CMS.DataEngine.GeneralConnection ogcConn = new Kentico.CMS.DataEngine.GeneralConnection(Functions.GetConnectionString());
                    ogcConn.DataConnection.ExecuteQuery(sql, null, Kentico.CMS.MetadataEngine.MetadataQueryTypeEnum.SQLQuery);
                } catch (System.Exception ex) {
                    // If there was a general error
                    lblError.Text = ResMan.GetString("TemplateWizard_Table.ErrorCreateTable") + " " + ex.Message;
                    // A failed CREATE returns here, before the settings, schema and folders are
                    // written, so none of them refers to a table that was not created.
                    return false;
                }
                // Set the tablename
                Kentico.CMS.MetadataEngine.MetadataProvider.SetSettingsValue(ClassName, "tablename", txtTableName.Text);
                // Save the xml schema of the new table 
                SaveXMLSchema();
                // Create the necessary directory structure
                Functions.EnsureDiskPath(Functions.GetMetadataPath() + "\\" + ClassName.Split('.')[0] + "\\" + ClassName.Split('.')[1] + "\\Forms\\config.config", Functions.GetMetadataPath());
                // ClassName must contain at least one dot, and its first two parts name the
                // folders: cms.news gives cms\news\Forms and cms\news\Transformations under the
                // metadata path.
                Functions.EnsureDiskPath(Functions.GetMetadataPath() + "\\" + ClassName.Split('.')[0] + "\\" + ClassName.Split('.')[1] + "\\Transformations\\config.config", Functions.GetMetadataPath());
                return true;
            } else {
                // Container branch: no table is created; the cms.class record for ClassID is
                // loaded, its IsCoupledClass flag is cleared and saved, and only then is the
                // wizard told to move on.
                Kentico.CMS.DataEngine.GeneralConnection obj = new Kentico.CMS.DataEngine.GeneralConnection(Functions.GetConnectionString());
                Kentico.CMS.DataEngine.DataClass cls = new Kentico.CMS.DataEngine.DataClass("cms.class", ClassID, obj);
                cls.SetValue("IsCoupledClass", false);
                cls.Update();
                if (nextStep != null) {
                    nextStep();
                }
                return true;
            }
        }
        bool ITemplateWizardStep.IsValid() {
            return this.IsValid();
        }
        public string GetStepHeader() {
            return ResMan.GetString("TemplateWizard_Table.StepHeader");
        }
        string ITemplateWizardStep.GetStepHeader() {
            return this.GetStepHeader();
        }
        public string GetStepDescription() {
            return ResMan.GetString("TemplateWizard_Table.StepDescription");
        }
        string ITemplateWizardStep.GetStepDescription() {
    
            return this.GetStepDescription();
        }
        #endregion
    
    
        #region "Properties"
    
        /// <summary>
        /// Kept in ViewState so it survives postbacks; Convert.ToString turns a missing entry into
        /// an empty string.
        /// </summary>
        public string PKClassName {
            get { return System.Convert.ToString(ViewState["PKClassName"]); }
            set { ViewState["PKClassName"] = value; }
        }    
        public string ClassName {
            get { return System.Convert.ToString(ViewState["ClassName"]); }
            set {
                ViewState["ClassName"] = value;
                // Example: cms.news fills the table name cms_news; a value without a dot makes the
                // [1] index throw.
                txtTableName.Text = value.Split('.')[0] + "_" + value.Split('.')[1];
                if (fillClassname != null) {
                    fillClassname();
                }
                // Spaces become underscores, the part after the first dot is taken and ID is
                // appended, so PKClassName CMS.News Item gives News_ItemID. PKClassName must
                // contain a dot by now, or the [1] index throws.
                txtPKName.Text = Microsoft.VisualBasic.Strings.Replace("" + PKClassName, " ", "_", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary).Split('.')[1] + "ID";
            }
        }
    
        /// <summary>
        /// An unset ClassID reads as 0, because Convert.ToInt32 of a missing ViewState entry
        /// returns 0.
        /// </summary>
        public int ClassID {
            get { return System.Convert.ToInt32(ViewState["ClassID"]); }
            set { ViewState["ClassID"] = value; }
        }    
        #endregion
    
    
        /// <summary>
        /// Must run after the table exists: it reads the table's column layout through a one-row
        /// query and stores it as the class's XML schema.
        /// </summary>
        private void SaveXMLSchema() {
            // Create a dataconnection for the table  
            string tablename = null;
            string classname = null;
    
            tablename = txtTableName.Text.Trim();
            classname = ClassName;

            System.Data.SqlClient.SqlConnection sqlcon = new System.Data.SqlClient.SqlConnection(Functions.GetConnectionString());
            // Closing brackets in the name are doubled so the name stays inside the bracketed
            // identifier; only the schema is read, not the row.
            System.Data.SqlClient.SqlDataAdapter sqlda = new System.Data.SqlClient.SqlDataAdapter("select top 1 * from [" + tablename.Replace("]", "]]") + "] order by 1 ", sqlcon);
    
            // Get the schema of the query as a DataSet, create a string containing the XML presentation of the schema, save the string into the cms_class
            System.Data.DataSet ds = new System.Data.DataSet();
            // FillSchema opens and closes the connection itself and adds a DataTable named after
            // the class; SchemaType.Mapped applies the adapter's table mappings.
            sqlda.FillSchema(ds, System.Data.SchemaType.Mapped, classname);
            // Replace the encoding to utf-8 (instead of utf-16) for proper file save
            Kentico.CMS.MetadataEngine.MetadataProvider.SetXMLSchema(classname, Microsoft.VisualBasic.Strings.Replace("" + ds.GetXmlSchema(), "utf-16", "utf-8", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary));
        }
    }
}
