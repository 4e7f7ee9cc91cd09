using System;
using System.IO;
using System.Web;
using System.Data;
using System.Text;
using System.Web.UI;
using System.Web.Caching;
using System.Xml.XPath;
using System.Web.Configuration;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.Web.SessionState;
using System.Security.Principal;
using System.Data.SqlClient;
using System.Configuration;
using Kentico.ResourceManager;

using Microsoft.VisualBasic;

using Kentico.CMS.DataEngine; 
using Kentico.CMS.CMSControls;
using Kentico.CMS.TreeEngine; 
using Kentico.CMS.MetadataEngine;

namespace Kentico.CMS.CMSDesk 
{
	public class Logon : System.Web.UI.Page
	{		
		protected LogonForm LogonForm1;
		protected Literal ltlFrameNameScript;
		protected Label lblError;

		[System.Diagnostics.DebuggerStepThrough]
		private void InitializeComponent()
		{
			this.Load += new System.EventHandler(Page_Load);
			LogonForm1.LogonSuccessful += new LogonForm.LogonSuccessfulEventHandler(LogonSuccessful);
		}

		private void Page_Init(object sender, System.EventArgs e)
		{
			InitializeComponent();
		}

		private void Page_Load(object sender, System.EventArgs e)
		{			
            string mainFrameName = ConfigurationSettings.AppSettings["CMSParentFrameName"];      

            // Check if the custom logon frame holder is defined
            if (Strings.Trim(mainFrameName + "") == "")
            {
                // A blank or whitespace-only setting falls back to the topmost window.
                mainFrameName = "top";
            }
      
            // Frame name of the administration frames
            ltlFrameNameScript.Text = ""; 
            ltlFrameNameScript.Text += "<script type=\"text/javascript\">"; 
            // Single quotes are escaped so the name stays inside the JavaScript string literal.
            ltlFrameNameScript.Text += " frameName = '" + Strings.Replace(mainFrameName, "'", "\\'", 1, -1, CompareMethod.Binary) + "';";           
            ltlFrameNameScript.Text += "</script>"; 

            try
            {          
                // The checks and prefills run only on the first request, so a failed logon
                // postback keeps what the user typed.
                if (!this.Page.IsPostBack)
                {                   
                    // Check if checking the system settings is not disabled
                    if ((ConfigurationSettings.AppSettings["CMSCheckDiskPermissions"] == null) || (ConfigurationSettings.AppSettings["CMSCheckDiskPermissions"].ToString().ToLower() != "false"))
                    {
                        this.CheckSystemSettings();
                    } 

                    // The forms sign-in's default page (Mono's RedirectFromLoginPage goes to the application's root instead)
                    this.LogonForm1.RedirectTo = System.Web.Security.FormsAuthentication.DefaultUrl;

                    // Expanded path in content tree
                    if (Request.QueryString["expandidpath"] + "" != "")
                    {
                        this.LogonForm1.RedirectTo = "default.aspx?expandidpath=" + Request.QueryString["expandidpath"] + "&expandmode=" + Request.QueryString["expandmode"];
                    }
                    // User returning back to administration
                    string redirect = Request.QueryString["ReturnUrl"] + "";
                    // A ReturnUrl is applied after expandidpath, so it wins when both are given.
                    // It is used only if it stays on this host.
                    if ((redirect + "" != "") && IsLocalUrl(redirect))
                    {
                        this.LogonForm1.RedirectTo = redirect;
                    }

                    // User name from query string
                    if (Request.QueryString["user"] + "" != "")
                    {
                        LogonForm1.UserNameTextBox.Text = Request.QueryString["user"] + "";
                    }
                }
            }
            catch (Exception ex)
            {
                lblError.Text = string.Format(ResMan.GetString("Logon.ErrorOccured"), ex.Message) + "</ br>";
            }
		}


        /// <summary>
        /// Returns true if the URL points to the current host.
        /// </summary>
        /// <param name="url">URL to check</param>
        private bool IsLocalUrl(string url)
        {
            foreach (char c in url)
            {
                // Control and whitespace characters are refused, since browsers may strip them and
                // turn the URL into one that leaves the site.
                if (char.IsControl(c) || char.IsWhiteSpace(c))
                {
                    return false;
                }
            }
            // Protocol-relative forms, including a backslash that browsers treat as a slash, would
            // point to another host while looking relative.
            if (url.StartsWith("//") || url.StartsWith("/\\") || url.StartsWith("\\"))
            {
                return false;
            }
            Uri uri;
            if (Uri.TryCreate(url, UriKind.Relative, out uri))
            {
                return true;
            }
            if (Uri.TryCreate(url, UriKind.Absolute, out uri))
            {
                // Absolute URLs must use http or https and match the request's host and port,
                // ignoring case.
                return ((uri.Scheme == Uri.UriSchemeHttp) || (uri.Scheme == Uri.UriSchemeHttps))
                    && string.Equals(uri.Authority, Request.Url.Authority, StringComparison.OrdinalIgnoreCase);
            }
            return false;
        }


        /// <summary>
        /// Logon was successful. Store user name for current session.
        /// </summary>
        public void LogonSuccessful()
        {
            Functions.SetCurrentUserID(LogonForm1.UserNameTextBox.Text);
        }


        /// <summary>
        /// Display message about potential problems.
        /// </summary>
        private void CheckSystemSettings()
        {
            string errmsg = "";

            // Check write access to application disk
            try
            {
                //Try create file in application directory to determine whether you have write access to the directory
                StreamWriter sw = null;
                // The session ID in the file name keeps concurrent logons from sharing one test
                // file.
                string filePath = Server.MapPath("~/testsystemsettings_" + Session.SessionID + ".txt");
                sw = File.CreateText(filePath);
                sw.WriteLine("Test of permissions.");
                sw.Flush();
                sw.Close();

                // If configuration.xml exists (when there are not used web.config file settings) check write access to this file
                if (File.Exists(Server.MapPath("~/configuration.xml")))
                {
                    // Opening configuration.xml for append tests write access without changing its
                    // content.
                    sw = File.AppendText(Server.MapPath("~/configuration.xml"));
                    sw.Close();
                }

                // Remove test file
                File.Delete(filePath);               
            }
            catch (Exception)
            {
                // The message names the process account and the application folder so the required
                // permission can be granted.
                errmsg += Strings.Replace(ResMan.GetString("Logon.ErrorDiskAccess"), "#ACCOUNT#", WindowsIdentity.GetCurrent().Name, 1, -1, CompareMethod.Binary) + Server.MapPath("~/") + "<br>";
                errmsg += ResMan.GetString("Logon.ErrorDiskAccessSetupPermissions") + "<br><img src=\"Design\\Images\\";
                // The help image depends on whether the account name contains "network".
                if (Strings.InStr(WindowsIdentity.GetCurrent().Name.ToLower(), "network", CompareMethod.Binary) > 0)
                {
                    errmsg += "NetworkServiceW2003.gif\"><br>";
                }
                else
                {
                    errmsg += "setuppermissions.jpg\"><br>";
                }
            }     

            // Check database connection by executing SQL command
            try
            {
                TreeProvider tree = Functions.GetTreeProvider();
                // The root lookup is only a probe, and its result is unused. Any failure is
                // reported as a connection error.
                tree.SelectSingleNode("/", TreePathTypeEnum.Parents); 
            }
            catch (Exception e)
            {
                errmsg += ResMan.GetString("Logon.ErrorSQLConnection") + " " + e.Message + "</ br>";
            }

            // Display errors
            if (errmsg + "" != "")
            {
                lblError.Text = errmsg;
            }
        }		

		protected override void OnInit(System.EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}
	}
}
