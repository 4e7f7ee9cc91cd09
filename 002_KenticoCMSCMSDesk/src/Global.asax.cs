/*
 * Handles application-wide events for the desk. At session start and at each request,
 * Functions.InstallRedirect is checked first, and the handler stops when it returns true.
 * Otherwise the session start stores the signed-in user's name through Functions.SetCurrentUserID.
 * An unhandled error is logged, then answered with a plain error page, unless the customErrors
 * mode read from web.config leaves it to ASP.NET.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Web;
using System.Web.SessionState;

using Kentico.CMS.CMSControls;
using Kentico.CMS.TreeEngine;
using Kentico.CMS.DataEngine;
using Kentico.CMS.EventLog;
using Kentico.CMS.MetadataEngine;
using Kentico.CMS.WorkflowEngine;

namespace Kentico.CMS.CMSDesk
{
    /// <summary>
    /// Application class whose public handlers are bound by ASP.NET to application and session
    /// events through their names.
    /// </summary>
    public class Global : System.Web.HttpApplication
    {

        public Global()
        {
            // Only creates the component container; no handler depends on it.
            InitializeComponent();
        }

        #region "Component Designer generated code"

        //Required by the Component Designer
        private System.ComponentModel.IContainer components;

        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
        }

        #endregion

        public void Application_Start(Object sender, EventArgs e)
        {
        }

        public void Session_Start(Object sender, EventArgs e)
        {
            // This check runs before the user ID is stored, so a true result leaves the session
            // without it.
            if (Functions.InstallRedirect())
            {
                return;
            }

            // Remember the loged user ID in session state variable
            if (this.User.Identity.Name + "" != "")
            {
                // Set the UserID if the user is authenticated
                Functions.SetCurrentUserID(this.User.Identity.Name);
            }
        }

        public void Application_BeginRequest(Object sender, EventArgs e)
        {
            // Runs on every request, so no page executes after InstallRedirect returns true.
            if (Functions.InstallRedirect())
            {
                return;
            }
        }

        public void Application_AuthenticateRequest(Object sender, EventArgs e)
        {
        }

        public void Application_Error(Object sender, EventArgs e)
        {
            // Log the exception to the database
            try
            {
                // The empty catch ensures that a failure to log never keeps the error page from
                // being written.
                Functions.LogEvent("E", "CMSDESK", "EXCEPTION", 0, "", Server.GetLastError().ToString());
            }
            catch (Exception)
            { }
            
            // Do not proceed if the error is an HTTP exception
            if (Server.GetLastError().GetType() == typeof(HttpException))
            {
                // The type is compared exactly, so only a plain HttpException returns here;
                // subclasses still get the custom page.
                return;
            }

            // Display the error screen only if not in debug mode
            System.Xml.XmlDocument xdoc = new System.Xml.XmlDocument();
            // web.config is parsed as XML on each error, and the mode attribute is matched
            // case-sensitively.
            xdoc.Load(Server.MapPath("~/web.config"));
            if (xdoc.SelectSingleNode("/configuration/system.web/customErrors[@mode='Off']") != null)
            {
                // With mode Off, nothing is written, so ASP.NET shows its own error output.
                return;
            }

            // Clears any partly written output so the error page stands alone.
            Response.Clear();
            Response.Write("<html><header><title>Error</title></header><body style=\"font-family:arial\">");
            Response.Write("<p>An error occurred when processing your request. Please contact your administrator for help.<p>");

            // Display the exception message if not in live mode
            if (xdoc.SelectSingleNode("/configuration/system.web/customErrors[@mode='RemoteOnly']") != null && this.Request.IsLocal)
            {
                // Details appear only for RemoteOnly on a local request; for a remote request or
                // another mode, only the generic message is shown.
                Response.Write("<p><span style=\"color:blue;cursor:hand\" onclick=\"if (document.getElementById('error').style.display == 'none') {document.getElementById('error').style.display='block'} else {document.getElementById('error').style.display = 'none'};\">Show error details</span>");
                // The exception text is HTML-encoded before it goes inside the pre block.
                Response.Write("<span id=\"error\" style=\"display:none\"><pre>" + Server.HtmlEncode(Server.GetLastError().ToString()) + "</pre></span></p>");
            }
            Response.Write("</body></html>");
            Response.End();
        }

        public void Session_End(Object sender, EventArgs e)
        {
        }

        public void Application_End(Object sender, EventArgs e)
        {
        }
    }
}
