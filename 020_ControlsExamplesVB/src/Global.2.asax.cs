using System;
using System.Web;
using System.Web.SessionState;


namespace ControlsExamplesVB {
	public partial class Global : System.Web.HttpApplication {

		public Global() {
			InitializeComponent();
		}

		public void Application_Start(object sender, System.EventArgs e) {

		}

		public void Session_Start(object sender, System.EventArgs e) {

		}

		public void Application_BeginRequest(object sender, System.EventArgs e) {

		}

		public void Application_AuthenticateRequest(object sender, System.EventArgs e) {

		}

		public void Application_Error(object sender, System.EventArgs e) {

		}

		public void Session_End(object sender, System.EventArgs e) {

		}

		public void Application_End(object sender, System.EventArgs e) {

		}

	}

}
