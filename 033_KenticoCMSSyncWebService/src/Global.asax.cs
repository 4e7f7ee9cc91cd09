using System;
using System.ComponentModel;
using System.Web;
using System.Web.SessionState;
using Kentico.CMS;
using Kentico.CMS.DataEngine;

using Microsoft.VisualBasic;

using Kentico.CMS.TreeEngine;

using Kentico.ResourceManager;

namespace Kentico.CMS.SyncWebService
{
	/// <summary>
	/// Web application class of the service.
	/// </summary>
	public class Global : System.Web.HttpApplication
	{
    /// <summary>
    /// Required designer variable.
    /// </summary>
    private System.ComponentModel.IContainer components = null;

    /// <summary>
    /// The designer container is created for every application instance even though no components
    /// are added to it.
    /// </summary>
    public Global()
    {
      InitializeComponent();
    }

    #region "Web Form Designer generated code"
    /// <summary>
    /// Required method for Designer support - do not modify
    /// the contents of this method with the code editor.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough]
    private void InitializeComponent()
    {    
      this.components = new System.ComponentModel.Container();
    }
    #endregion

    /// <summary>
    /// All the application and session event handlers are intentionally empty; user and culture
    /// state is set up lazily by Functions instead.
    /// </summary>
    public void Application_Start(Object sender, EventArgs e)
    {
    }

    public void Session_Start(Object sender, EventArgs e)
    {
    }

    public void Application_BeginRequest(Object sender, EventArgs e)
    {
    }

    public void Application_AuthenticateRequest(Object sender, EventArgs e)
    {
    }

    public void Application_Error(Object sender, EventArgs e)
    {
    }

    public void Session_End(Object sender, EventArgs e)
    {
    }

    public void Application_End(Object sender, EventArgs e)
    {
    }
		
	}
}
