/*
 * Sets trialHeight from the CMSLicenseKey app setting. Page_Load reads the key, takes eight
 * characters from it, and picks "0" or "20" by comparing them with a fixed string.
 */
using System;
using System.Configuration;
using System.ComponentModel;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;



namespace Kentico.CMS.CMSDesk
{
	/// <summary>
	/// Main desk frame page.
	/// </summary>
	public class defaultMain : System.Web.UI.Page
	{
        /// <summary>
        /// Height as a string, either "20" or "0", assigned on every load.
        /// </summary>
        protected string trialHeight;

		#region "Web form designer generated code"

		#pragma warning disable 169

		//This call is required by the ASP.NET Web Form Designer.
		private object designerPlaceholderDeclaration;		
		
		[System.Diagnostics.DebuggerStepThrough()]
		private void InitializeComponent()
		{    
			this.Load += new System.EventHandler(this.Page_Load);
		}

		override protected void OnInit(EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}

		#region "Method handlers"

		private void Page_Init(System.Object sender, System.EventArgs e)
		{
			//This call is required by the ASP.NET Web Form Designer.
			InitializeComponent();
		}
		
		#endregion

		#endregion

        #region "Page events"

        private void Page_Load(System.Object sender, System.EventArgs e)
		{
            string envelopeKey = ConfigurationSettings.AppSettings["CMSLicenseKey"];

            // Takes the characters at indexes 13 through 20; a setting shorter than 21 characters
            // throws ArgumentOutOfRangeException, and a missing setting leaves envelopeKey null,
            // so the call throws.
            string key = envelopeKey.Substring(13, 8);

            if (key != "00000000")
            {
                trialHeight = "20";
            }
            else
            {
                trialHeight = "0";
            }
		}

        #endregion
    }
}
