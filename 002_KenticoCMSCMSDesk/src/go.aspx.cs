/*
 * Two code-behind pages: a status bar page whose load handler does nothing, and a trial page that
 * reads the license key from application settings and, when its date part is not all zeros, fills
 * a literal with the days left, a live-help chat button and a purchase link. Each page attaches
 * its Load handler in OnInit before calling the base, so the handler is in place when Load is
 * raised.
 */
using System;
using System.Web;
using System.Data;
using System.Text;
using System.Web.UI;
using System.Web.Caching;
using System.Web.Configuration;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.Web.SessionState;
using System.Data.SqlClient;
using System.Configuration;
using Microsoft.VisualBasic;

using Kentico.CMS.DataEngine;
using Kentico.ResourceManager;
using Kentico.CMS.CMSControls;
using Kentico.CMS.TreeEngine;
using Kentico.CMS.EventLog;
using Kentico.CMS.MetadataEngine;
using Kentico.CMS.Staging;

namespace Kentico.CMS.CMSDesk
{
	/// <summary>
	///	Status bar page. 
	/// </summary>
	public class StatusBar : Page
	{
		[System.Diagnostics.DebuggerStepThrough]
		private void InitializeComponent()
		{
			this.Load += new EventHandler(Page_Load);
		}

		private void Page_Init(object sender, EventArgs e)
		{
			InitializeComponent();
		}

		private void Page_Load(object sender, EventArgs e)
		{
		}

		protected override void OnInit(EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}
	}

	/// <summary>
	/// Trial information page.
	/// </summary>
	public class trial : Page
	{
		/// <summary>
		/// Receives the whole trial banner as raw HTML and stays empty when the license date part
		/// is all zeros.
		/// </summary>
		protected Literal ltlTrialInfo;

		[System.Diagnostics.DebuggerStepThrough]
		private void InitializeComponent()
		{
			this.Load += new EventHandler(Page_Load);
		}

		private void Page_Init(object sender, EventArgs e)
		{
			InitializeComponent();
		}

        protected void Page_Load(object sender, EventArgs e)
        {
            // Display trial message
            string licenseKey = ConfigurationSettings.AppSettings["CMSLicenseKey"];
            // Characters 13 to 20 of the key are read as a four-digit year, month and day; a
            // missing setting or a key shorter than 21 characters makes this throw, and nothing
            // here catches it.
            string dateString = licenseKey.Substring(13, 8);
            if (dateString != "00000000")
            {
                ltlTrialInfo.Text = ResMan.GetString("Header.TrialExpires") + " ";
                DateTime expiration = new DateTime(Int32.Parse(dateString.Substring(0, 4)), Int32.Parse(dateString.Substring(4, 2)), Int32.Parse(dateString.Substring(6, 2)));
                // The day count is reduced by one before display, so an expiration ten days after
                // today shows 9; the week arguments do not affect a day interval.
                ltlTrialInfo.Text += (DateAndTime.DateDiff(DateInterval.Day, System.DateTime.Today, expiration, Microsoft.VisualBasic.FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) - 1).ToString();
                ltlTrialInfo.Text += " " + ResMan.GetString("Header.TrialExpiresDays");

                // The chat script URL gets the current time appended, so each page view fetches it
                // anew rather than a cached copy.
                ltlTrialInfo.Text += "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" + ResMan.GetString("Header.LiveHelp") +
                                     " <div id=\"ps_kentico_chat_button\" style=\"display:inline\"></div><div id=\"ps_kentico_chat_invitation\" style=\"z-index:100;position:absolute;left:0px;top:0px;\"></div><script id=\"ps_kentico_scr\" language=\"JavaScript\"></script><script language=\"JavaScript\">if(document.getElementById)document.getElementById(\"ps_kentico_scr\").src=\"http://image.providesupport.com/js/kentico/safe-standard.js?ps_t=\"+new Date().getTime()+\"&online-image=http%3A//www.vendor.example/outside/chatonline.gif&offline-image=http%3A//www.vendor.example/outside/chatoffline.gif\"</script><noscript><a href=\"http://www.providesupport.com?messenger=kentico\" target=\"_blank\">Live Support Chat</a></noscript>";
                ltlTrialInfo.Text += "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;<a href=\"http://www.vendor.example/en/buy\" target=\"_blank\">" + ResMan.GetString("Header.BuyNow") + "</a>";
            }
        }

		protected override void OnInit(EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}
	}
}
