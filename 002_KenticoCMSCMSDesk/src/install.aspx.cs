using System;
using System.Data;
using System.Configuration;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Data.SqlClient;
using System.IO;
using System.Security.Principal;
using System.Xml;

using Kentico.CMS.CMSControls;
using Kentico.CMS.TreeEngine;
using Kentico.CMS.DataEngine;
using Kentico.CMS.MetadataEngine;
using Kentico.CMS.WorkflowEngine;

using Microsoft.VisualBasic;


namespace Kentico.CMS.CMSDesk
{
    public class install : System.Web.UI.Page
    {

        #region "Controls"

        protected System.Web.UI.WebControls.Label lblHeader;
        protected System.Web.UI.WebControls.Button btnInstallDB;
        protected System.Web.UI.WebControls.Label lblExistingDatabaseName;
        protected System.Web.UI.WebControls.TextBox txtExistingDatabaseName;
        protected System.Web.UI.WebControls.CheckBox chkCreateDatabaseObjects;
        protected System.Web.UI.WebControls.Panel pnlStepDatabase;
        protected System.Web.UI.WebControls.Label lblUsername;
        protected System.Web.UI.WebControls.TextBox txtUsername;
        protected System.Web.UI.WebControls.Label lblPassword;
        protected System.Web.UI.WebControls.TextBox txtPassword;
        protected System.Web.UI.WebControls.Label lblServerName;
        protected System.Web.UI.WebControls.TextBox txtServerName;
        protected System.Web.UI.WebControls.Label lblCreateDatabaseObjects;
        protected System.Web.UI.WebControls.Label lblError;
        protected System.Web.UI.WebControls.Label lblInfo;
        protected System.Web.UI.WebControls.Label lblCompleted;
        protected System.Web.UI.WebControls.HyperLink lnkCMSDesk;
        protected System.Web.UI.WebControls.HyperLink lnkWebSite;
        protected System.Web.UI.WebControls.Panel pnlFinished;
        protected System.Web.UI.WebControls.Label lblLog;
        protected System.Web.UI.WebControls.TextBox txtLog;
        protected System.Web.UI.WebControls.Panel pnlLog;
        protected System.Web.UI.WebControls.RadioButton radCreateNew;
        protected System.Web.UI.WebControls.Label lblCreateNew;
        protected System.Web.UI.WebControls.TextBox txtNewDatabaseName;
        protected System.Web.UI.WebControls.RadioButton radUseExisting;
        protected System.Web.UI.WebControls.Label lblNewDatabaseName;
        protected System.Web.UI.WebControls.RadioButton radWindowsAuthentication;
        protected System.Web.UI.WebControls.RadioButton radSQLAuthentication;
        protected System.Web.UI.WebControls.PlaceHolder plcSQLAuthentication;
        protected System.Web.UI.WebControls.Label lblSQLServer;
        protected System.Web.UI.WebControls.Label lblDatabase;
        protected System.Web.UI.WebControls.Label lblServerInfo;
        protected System.Web.UI.WebControls.Label lblSystemError;

        // Placeholder declaration required by the Web Form Designer
        private object designerPlaceholderDeclaration;

        #endregion


        #region "Variables"

        public SQLServerAuthenticationModeEnum authenticationType = SQLServerAuthenticationModeEnum.SQLServerAuthentication;
        private string mResult;

        #endregion


        #region "Event handling"

        override protected void OnInit(EventArgs e)
        {
            InitializeComponent();
            base.OnInit(e);
        }

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
            this.Load += new System.EventHandler(this.Page_Load);
            this.PreRender += new System.EventHandler(this.Page_PreRender);
            this.btnInstallDB.Click += new System.EventHandler(this.btnInstallDB_Click);
        }

        /// <summary>
        /// Page init event handles intialization.
        /// </summary>
        /// <param name="sender">Object sender.</param>
        /// <param name="e">Event arguments.</param>
        private void Page_Init(object sender, EventArgs e)
        {
            // CODEGEN: This method call is required by the ASP.NET Web Form Designer.
            InitializeComponent();
        }

        /// <summary>
        /// Page load event handles initialization.
        /// </summary>
        /// <param name="sender">Object sender.</param>
        /// <param name="e">Event arguments.</param>
        private void Page_Load(object sender, System.EventArgs e)
        {
            if (!IsPostBack)
            {
                if (ConfigurationSettings.AppSettings["CMSConnectionString"] + "" != "")
                {
                    // Connection string is already set - redirect to default
                    Response.Redirect("default.aspx");
                }

                // Get website name
                string name = Functions.GetWebApplicationVirtualPath().Replace("/", "");

                // If virtual directory name is empty (physical website), set default name
                if ((name + "") == "")
                {
                    name = "KenticoCMS";
                }

                txtNewDatabaseName.Text = name;

                // Perform the check
                if ((ConfigurationSettings.AppSettings["CMSCheckDiskPermissions"] == null) || (ConfigurationSettings.AppSettings["CMSCheckDiskPermissions"].ToString().ToLower() != "false"))
                {
                    CheckSystemSettings();
                }
            }
            else
            {
                // Hide password
                string pass = "";
                if (Session["install.password"] != null)
                {
                    for (int i = 1; i <= Convert.ToString(Session["install.password"]).Length; i++)
                    {
                        pass += "*";
                    }
                }

                if (txtPassword.Text != pass)
                {
                    Session["install.password"] = txtPassword.Text.Trim();
                    pass = "";
                    for (int i = 1; i <= Convert.ToString(Session["install.password"]).Length; i++)
                    {
                        pass += "*";
                    }

                    txtPassword.Attributes.Add("value", pass);
                }
            }

            lblError.Text = "";

            // Set the labels
            lblHeader.Text = ResMan.GetString("Install.DBHeader");
            lblExistingDatabaseName.Text = ResMan.GetString("Install.lblExistingDatabaseName");
            lblCreateDatabaseObjects.Text = ResMan.GetString("Install.chkCreateDatabaseObjects");
            btnInstallDB.Text = ResMan.GetString("Install.btnInstallDB");
            lblPassword.Text = ResMan.GetString("Install.lblPassword");
            lblUsername.Text = ResMan.GetString("Install.lblUsername");
            lblServerName.Text = ResMan.GetString("Install.lblServername");
            lblCompleted.Text = ResMan.GetString("Install.DBSetupOK");
            lnkWebSite.Text = ResMan.GetString("Install.lnkWebsite");
            lblLog.Text = ResMan.GetString("Install.lblLog");
            radCreateNew.Text = ResMan.GetString("Install.radCreateNew");
            radUseExisting.Text = ResMan.GetString("Install.radUseExisting");
            lblNewDatabaseName.Text = ResMan.GetString("Install.lblNewDatabaseName");
            radSQLAuthentication.Text = ResMan.GetString("Install.radSQlAuthentication");
            radWindowsAuthentication.Text = ResMan.GetString("Install.radWindowsAuthentication");
            lblSQLServer.Text = ResMan.GetString("Install.lblSQLServer");
            lblDatabase.Text = ResMan.GetString("Install.lblDatabase");

            // Register onclientClick with disabling postback
            btnInstallDB.Attributes.Add("OnClick", "document.getElementById('" + btnInstallDB.ClientID + "').disabled=true; document.getElementById('" + btnInstallDB.ClientID + "').value='" + ResMan.GetString("Install.InProgress") + "'; " + this.GetPostBackEventReference(btnInstallDB));

            // Log - clear
            mResult = "";
        }

        /// <summary>
        /// Handles page PreRender event.
        /// </summary>
        /// <param name="sender">Sender object.</param>
        /// <param name="e">Event arguments.</param>
        private void Page_PreRender(object sender, EventArgs e)
        {
            // Enable/disable fields
            SetFields();

            // Process results if available
            if ((mResult + "").Trim() != "")
            {
                // Display the result log
                txtLog.Text = mResult;
                pnlLog.Visible = true;
            }
            else
            {
                pnlLog.Visible = false;
            }
        }

        #endregion


        #region "Events"

        private void btnInstallDB_Click(object sender, EventArgs e)
        {
            // Default settings
            if (radWindowsAuthentication.Checked)
            {
                authenticationType = SQLServerAuthenticationModeEnum.WindowsAuthentication;
            }
            else
            {
                authenticationType = SQLServerAuthenticationModeEnum.SQLServerAuthentication;
            }

            if (txtServerName.Text.Trim() == "")
            {
                lblError.Text = ResMan.GetString("Install.ErrorServerEmpty");
                return;
            }

            // If existing database is selected
            if (radUseExisting.Checked)
            {
                // Make sure the database name is entered
                if (txtExistingDatabaseName.Text.Trim() == "")
                {
                    lblError.Text = ResMan.GetString("Install.ErrorDBNameEmpty");
                    return;
                }

            }
            else  // New database should be created
            {
                if (!CreateDatabase())
                {
                    lblError.Text = String.Format(ResMan.GetString("Install.ErrorCreateDB"), txtNewDatabaseName.Text);
                    return;
                }
                else
                {
                    txtExistingDatabaseName.Text = txtNewDatabaseName.Text;
                    radCreateNew.Checked = false;
                    radUseExisting.Checked = true;
                }
            }

            // Hide the log
            pnlLog.Visible = false;

            // Get the password
            string pass = Convert.ToString(Session["install.password"]) + "";

            // Test connection
            string result = InstallerFunctions.TestConnection(authenticationType, txtServerName.Text.Trim(), txtExistingDatabaseName.Text.Trim(), txtUsername.Text.Trim(), pass);
            if (result + "" != "")
            {
                lblError.Text = result;
                return;
            }

            // Compose connection string
            string connectionString = InstallerFunctions.GetConnectionString(authenticationType, txtServerName.Text.Trim(), txtExistingDatabaseName.Text.Trim(), txtUsername.Text.Trim(), pass, 120);

            // Create database objects if the option is checked
            if (chkCreateDatabaseObjects.Checked)
            {
                if (InstallDatabase(connectionString, Server.MapPath("~/cmsdesk/SQL")))
                {
                    SetConfigValue(Server.MapPath("~/web.config"), "CMSConnectionString", connectionString);
                    pnlStepDatabase.Visible = false;
                    pnlFinished.Visible = true;
                }
                else
                {
                    // display error
                    lblError.Text = ResMan.GetString("Install.ErrorSetupDB");
                }
            }
            else   // Functions sepcified -> on to next step
            {
                SetConfigValue(Server.MapPath("~/web.config"), "CMSConnectionString", connectionString);
                pnlStepDatabase.Visible = false;
                pnlFinished.Visible = true;
            }
        }


        /// <summary>
        /// Sets the value of the key in configuration file.
        /// </summary>
        /// <param name="configFilePath">Path to the configuration file.</param>
        /// <param name="key">Key to set.</param> 
        /// <param name="value">Value to set.</param>
        private void SetConfigValue(string configFilePath, string key, string value)
        {
            // Setup connection strings
            XmlDocument xmlDoc = new XmlDocument();
            xmlDoc.Load(configFilePath);

            XmlNode node = xmlDoc.SelectSingleNode("/configuration/appSettings/add[@key='" + key + "']");
            XmlAttribute attr = null;

            // If key is missing add new
            if (node == null)
            {
                node = xmlDoc.CreateElement("add");

                // Key attribute
                attr = xmlDoc.CreateAttribute("key");
                attr.Value = key;
                node.Attributes.Append(attr);

                // Value attribute
                attr = xmlDoc.CreateAttribute("value");
                attr.Value = value;
                node.Attributes.Append(attr);

                // Append he new node
                xmlDoc.SelectSingleNode("/configuration/appSettings").AppendChild(node);
            }
            else
            {
                // Set the value attribute
                attr = node.Attributes["value"];
                attr.Value = value;
            }

            // Save the document
            xmlDoc.Save(configFilePath);
        }


        /// <summary>
        /// Adds the result to log.
        /// </summary>
        /// <param name="result">Text to add.</param>
        public void AddResult(string result)
        {
            mResult = result + "\r\n" + mResult;
        }


        /// <summary>
        /// Creates new database on the specified server using the parameters from the form.
        /// </summary>
        public bool CreateDatabase()
        {
            try
            {
                // SQL Connection
                SqlConnection conn = null;

                // Serialize the password
                string pass = Convert.ToString(Session["install.password"]) + "";

                // Compose connection string - we will connect to master
                conn = new SqlConnection(InstallerFunctions.GetConnectionString(authenticationType, txtServerName.Text.Trim(), "", txtUsername.Text.Trim(), pass, 120));

                AddResult(ResMan.GetString("Installer.LogCreatingDatabase") + " " + txtNewDatabaseName.Text.Trim());

                // Open the connection
                conn.Open();

                // Create new database
                string err = RunSQLQuery(conn, "CREATE DATABASE [" + txtNewDatabaseName.Text.Trim().Replace("]", "]]") + "]  COLLATE SQL_Latin1_General_CP1_CI_AS");
                if (err + "" != "")
                {
                    AddResult(ResMan.GetString("Intaller.LogErrorCreateDB") + " " + err);
                    conn.Close();
                    return false;
                }

                conn.Close();

                return true;
            }
            catch (Exception ex)
            {
                AddResult(ResMan.GetString("Intaller.LogErrorCreateDB") + " " + ex.Message);
            }

            return false;
        }


        /// <summary>
        /// Runs the install SQL scripts in order to complete the installation.
        /// </summary>
        /// <param name="connectionString">Database connection string to connect to.</param>
        /// <param name="scriptsFolder">Scripts folder to run.</param>
        /// <returns>True if the installation was successful.</returns>
        public bool InstallDatabase(string connectionString, string scriptsFolder)
        {
            // Now create DB objects + default data
            string virtPath = Functions.GetWebApplicationVirtualPath();
            string result = null;

            SqlConnection conn = new SqlConnection(connectionString);
            conn.Open();

            // 1st server default
            result = ProceedSQLScripts("createDBObjects.txt", conn, scriptsFolder, virtPath);
            if (result + "" != "")
            {
                AddResult(ResMan.GetString("Installer.LogErrorCreateDBObjects") + " " + result);
                conn.Close();
                return false;
            }

            conn.Close();
            conn.Open();

            result = ProceedSQLScripts("insertDefaultData.txt", conn, scriptsFolder, virtPath);
            if (result + "" != "")
            {
                AddResult(ResMan.GetString("Installer.LogErrorDefaultData") + " " + result);
                conn.Close();
                return false;
            }

            if (File.Exists(scriptsFolder + "\\webproject.txt"))
            {
                result = ProceedSQLScripts("webproject.txt", conn, scriptsFolder, virtPath);
                if (result + "" != "")
                {
                    AddResult(ResMan.GetString("Installer.LogErrorDefaultData") + " " + result);
                    conn.Close();
                    return false;
                }
            }

            // Close the connection
            conn.Close();

            return true;
        }


        /// <summary>
        /// Executes the given SQL query.
        /// </summary>
        /// <param name="conn">SQL connection.</param>
        /// <param name="query">Query to execute.</param>
        private string RunSQLQuery(SqlConnection conn, string query)
        {
            try
            {
                // run the query on the server
                SqlCommand qry = new SqlCommand(query, conn);
                qry.ExecuteNonQuery();
                return "";
            }
            catch (Exception ex)
            {
                return ex.Message;
            }
        }


        /// <summary>
        /// Runs the SQL scripts one by one.
        /// </summary>
        /// <param name="fileName">File name to proceed.</param>
        /// <param name="conn">SQL connection.</param>
        /// <param name="scriptsFolder">Scripts folder where the SQL scripts can be found.</param>
        /// <param name="virtDirName">Virt dir name.</param>
        /// <returns>Returns error message if failed, empty otherwise.</returns>
        private string ProceedSQLScripts(string fileName, SqlConnection conn, string scriptsFolder, string virtDirName)
        {
            StreamReader reader = null;
            string line = null;
            string script = null;
            string[] scripts = null;
            int i = 0;
            string scpt = null;
            string result = null;

            reader = File.OpenText(scriptsFolder + "\\" + fileName);
            while (reader.Peek() > -1)
            {
                line = reader.ReadLine();

                if (Strings.Trim(line + "") != "")
                {
                    script = script + line + ";";
                }
            }

            // Trim the ';' from  the end
            if (Strings.Trim(script + "") != "")
            {
                script = Strings.Left(script, script.Length - 1);
            }

            if (script == null)
            {
                // Unknown script, return
                return null;
            }

            // Convert SQL scripts to list - allow setu-up of scripts in one file
            scripts = script.Split(';');

            reader.Close();

            // Trim the ending compored of / chars
            virtDirName = virtDirName.TrimEnd('/');

            // Execute the scripts
            for (i = scripts.GetLowerBound(0); i <= scripts.GetUpperBound(0); i++)
            {
                AddResult(ResMan.GetString("Installer.LogExecutingScript") + " " + scripts[i]);

                // Load specific script
                reader = File.OpenText(scriptsFolder + "\\" + scripts[i]);
                scpt = reader.ReadToEnd();
                reader.Close();

                // Do the replacements if KenticoCMS folder is not correct
                if ((scpt + "") != "")
                {
                    if (scripts[i].ToLower().Trim().EndsWith("_data.sql"))
                    {
                        // Replace the virt dir in the data
                        if ((virtDirName + "") != "")
                        {
                            scpt = Strings.Replace(scpt, "/KenticoCMS/files", virtDirName + "/files", 1, -1, CompareMethod.Text);
                            scpt = Strings.Replace(scpt, "/CorporateSite/", virtDirName + "/", 1, -1, CompareMethod.Text);
                        }
                        else
                        {
                            scpt = Strings.Replace(scpt, "/KenticoCMS/files", "/files", 1, -1, CompareMethod.Text);
                            scpt = Strings.Replace(scpt, "/CorporateSite/", "/", 1, -1, CompareMethod.Text);
                        }
                    }

                    // Run the query
                    result = RunSQLQuery(conn, scpt);
                    if ((result + "") != "")
                    {
                        return result;
                    }
                }
            }

            return "";
        }


        /// <summary>
        /// Sets the fields according to the current authentication mode.
        /// </summary>
        private void SetFields()
        {
            txtPassword.Enabled = radSQLAuthentication.Checked;
            txtUsername.Enabled = radSQLAuthentication.Checked;

            txtExistingDatabaseName.Enabled = radUseExisting.Checked;
            txtNewDatabaseName.Enabled = radCreateNew.Checked;
        }


        /// <summary>
        /// Checks if the system is configured properly.
        /// </summary>
        private void CheckSystemSettings()
        {
            string systemError = "";

            try
            {
                StreamWriter write = null;
                string tmpFile = null;
                tmpFile = Server.MapPath("~/testsystemsettings_" + Session.SessionID + ".txt");

                // CHeck write permissions - temporary file
                write = File.CreateText(tmpFile);
                write.WriteLine("Test of permissions.");
                write.Flush();
                write.Close();

                // Check write permissions - configuration file - it is used in later stages of the import
                if (File.Exists(Server.MapPath("~/configuration.xml")))
                {
                    write = File.AppendText(Server.MapPath("~/configuration.xml"));
                    write.Close();
                }

                // Delete the test file
                File.Delete(tmpFile);
            }
            catch (Exception)
            {
                systemError += Strings.Replace(ResMan.GetString("Logon.ErrorDiskAccess"), "#ACCOUNT#", WindowsIdentity.GetCurrent().Name, 1, -1, CompareMethod.Binary) + Server.MapPath("~/") + "<br>";
                systemError += ResMan.GetString("Logon.ErrorDiskAccessSetupPermissions") + "<br><img src=\"Design\\Images\\";

                if (Strings.InStr(WindowsIdentity.GetCurrent().Name.ToLower(), "network", CompareMethod.Binary) > 0)
                {
                    systemError += "NetworkServiceW2003.gif\"><br>";
                }
                else
                {
                    systemError += "setuppermissions.jpg\"><br>";
                }
            }

            if (systemError != "")
            {
                lblSystemError.Text = systemError;
            }
        }
        #endregion
    }
}
