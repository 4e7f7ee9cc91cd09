using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;


namespace Kentico.CMS.CMSDesk {
	/// <summary>
	/// Summary description for redirBrowse.
	/// </summary>
	public partial class RedirBrowse : System.Web.UI.Page {


		/// <summary>
		/// OnInit base function.
		/// </summary>
		/// <param name="e"></param>
		protected override void OnInit(EventArgs e) {

			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
			base.OnInit(e);
		}
		
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent() {   
			this.Load += new System.EventHandler(this.Page_Load);

		}
		#region " Page events"

		private void Page_Init(object sender, System.EventArgs e) {

			// Initialize the control
			InitializeComponent();
		}

		/// <summary>
		/// On load event.
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void Page_Load(object sender, System.EventArgs e) {

			string tmpCulture = "" + Request.QueryString["culture"] + "";
			string tmpTarget = "" + Request.QueryString["target"] + "";

			// Try to get culture from the request
			if (("" + tmpCulture + "" != "")) {
				// Remove old culture parameter
				tmpTarget = RemoveUrlParameter(tmpTarget, "lang=");

				// Add culture parameter
				tmpTarget = InsertUrlParameter(tmpTarget, "lang=" + tmpCulture);
			}

            // Save browsing mode to the session
            string mode = "" + Request.QueryString["setmode"];
            if (mode != "")
            {
                Session["CMSBrowseMode"] = mode;
            }

			// Redirect within this site only
			if (!IsLocalTarget(tmpTarget)) {
				tmpTarget = Functions.GetWebApplicationVirtualPath();
			}
			Response.Redirect(tmpTarget);
		}


		/// <summary>
		/// Returns true if the given URL points to this web site.
		/// </summary>
		/// <param name="url">URL to check.</param>
		private bool IsLocalTarget(string url) {
			Uri resolved;
			if (!Uri.TryCreate(Request.Url, url, out resolved)) {
				return false;
			}
			return ((resolved.Scheme == Uri.UriSchemeHttp) || (resolved.Scheme == Uri.UriSchemeHttps))
				&& String.Equals(resolved.Host, Request.Url.Host, StringComparison.OrdinalIgnoreCase);
		}

		#endregion


		#region " Functions"

		/// <summary>
		/// Insert URL parameter into given URL.
		/// </summary>
		/// <param name="url">URL to process.</param>
		/// <param name="parameter">Parameter to insert.</param>
		private static string InsertUrlParameter(string url, string parameter) {
			if (url.IndexOf('?') >= 0) {
				// Query string exists
				return url + "&" + parameter;
			}
			else {
				// No query string yet
				return url + "?" + parameter;
			}
		}


		/// <summary>
		/// Removes the given URL parameter from the url.
		/// </summary>
		/// <param name="url">URL to process.</param>
		/// <param name="parameter">Parameter to remove.</param>
		private static string RemoveUrlParameter(string url, string parameter) {
			int qIndex = url.IndexOf('?');

			if (qIndex >= 0) {
				string partOne = null;

				int itemCounter = 0;
				string partTwo = url.Substring(0, qIndex);
				string partThree = url.Substring(qIndex + 1);
				// Copy the first part
				partOne = partTwo;

				foreach (string s in partThree.Split('&')) {
					if (!s.StartsWith(parameter)) {
						if (itemCounter > 0) {
							partOne += "&";
						}
						else {
							partOne += "?";
						}
						partOne += s;
						itemCounter++;
					}
				}
				
				// Return resulting URL
				return partOne;
			}
			// Parameter not found
			else {
				return url;
			}
		}

		#endregion
	}
}
