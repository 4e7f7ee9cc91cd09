/*
 * Application-level handlers for the site. When a session starts for a signed-in user, the user's
 * CMS ID is stored in the session. Each request is passed to the CMS URL rewriter unless its path
 * lies under cmsdesk. Unhandled errors on cmsdesk URLs get a generic HTML error page, except for
 * HttpExceptions and when web.config sets customErrors mode to Off. The remaining handlers are
 * empty.
 */
namespace WebProjectCS
{
    using System;
    using System.Web;
    using System.Web.SessionState;

    using Kentico.CMS.UrlRewritingEngine;

    public class Global : System.Web.HttpApplication 
    {
        private System.ComponentModel.IContainer components = null;

        public Global()
        {
            InitializeComponent();
        }

        protected void Application_Start(Object sender, EventArgs e)
        {
        }

        protected void Session_Start(Object sender, EventArgs e)
        {
            // Anonymous sessions are skipped here; GetUserID fills the ID later when it is first
            // needed.
            if (((User.Identity.Name != null) && (User.Identity.Name != "")))
            {
                WebProjectCS.Functions.SetCurrentUserID(User.Identity.Name);
            }
        }

        protected void Application_BeginRequest(Object sender, EventArgs e)
        {
            string requestPath;
                        
            // Get current physical path
            requestPath = Request.CurrentExecutionFilePath.Substring(Request.ApplicationPath.Length);

            // Rewrite URL v smyslu Virtual path provider
            if (!requestPath.ToLower().StartsWith("/cmsdesk") && !requestPath.ToLower().StartsWith("cmsdesk"))
            {
                UrlRewriter.RewriteUrl(WebProjectCS.Functions.GetConnectionString());
            }
        }

        protected void Application_EndRequest(Object sender, EventArgs e)
        {
        }

        protected void Application_AuthenticateRequest(object sender, EventArgs e)
        {
        }

        protected void Application_Error(Object sender, EventArgs e)
        {
            // Handle main errors
            if ((this.Request.Url.ToString().ToLower().IndexOf("/cmsdesk/") > 0))
            {
                // For HttpExceptions apply default settings
                if (this.Server.GetLastError() is System.Web.HttpException)
                {
                    // Returning leaves the error to ASP.NET's standard handling.
                    return;
                }

                System.Xml.XmlDocument xmlDoc = new System.Xml.XmlDocument();
                // web.config is read from disk each time an error reaches this point.
                xmlDoc.Load(this.Server.MapPath("~/web.config"));
                
                // For localOff and remoteOnly customErrors apply default settings
                if (xmlDoc.SelectSingleNode("/configuration/system.web/customErrors[@mode='Off']") != null)
                {
                    return;
                }

                // Clear any response header content
                this.Response.Clear();
                this.Response.Write("<html><header><title>Error</title></header><body style=\"font-family:arial\">");
                this.Response.Write("<p>An error occurred when processing your request. Please contact your administrator for help.<p>");

                // Show reader expressive error if on localhost
                if ((xmlDoc.SelectSingleNode("/configuration/system.web/customErrors[@mode='RemoteOnly']") != null && this.Request.IsLocal))
                {
                    // Show details message
                    this.Response.Write("<p><span style=\"color:blue;cursor:hand\" onclick=\"if (document.getElementById('error').style.display == 'none') {document.getElementById('error').style.display='block'} else {document.getElementById('error').style.display = 'none'};\">Show error details</span>");
                    // The exception text is HTML-encoded before it is written into the page.
                    this.Response.Write("<span id=\"error\" style=\"display:none\"><pre>" + this.Server.HtmlEncode(this.Server.GetLastError().ToString()) + "</pre></span></p>");
                }

                this.Response.Write("</body></html>");
                // Ending the response keeps any other output from being added to this error page.
                this.Response.End();
            }
        }

        protected void Session_End(Object sender, EventArgs e)
        {
        }

        protected void Application_End(Object sender, EventArgs e)
        {
        }
                
        #region "Web Form Designer generated code"

        /// <summary>
        /// Only an empty component container is created.
        /// </summary>
        private void InitializeComponent()
        {    
            this.components = new System.ComponentModel.Container();
        }

        #endregion
    }
}
