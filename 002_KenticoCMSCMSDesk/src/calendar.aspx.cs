using System;
using System.Web;
using System.Web.UI;

using Kentico.CMS.CMSControls;

namespace Kentico.CMS.CMSDesk
{
	/// <summary>
	/// Calendar window of the date and time picker (DateTimePicker opens it from its SupportFolder):
	/// a calendar on the date of seldate, a time box when editTime is true and an empty choice when
	/// allowempty is true; OK writes the value into the opener's text box controlid and closes.
	/// </summary>
	public class CalendarDialog : Page
	{
		protected System.Web.UI.WebControls.Calendar calDate;
		protected System.Web.UI.WebControls.TextBox txtTime;
		protected System.Web.UI.WebControls.Button btnOK;
		protected System.Web.UI.WebControls.Button btnEmpty;
		protected System.Web.UI.WebControls.Literal ltlScript;

		private void InitializeComponent()
		{
			this.Load += new System.EventHandler(this.Page_Load);
			this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
			this.btnEmpty.Click += new System.EventHandler(this.btnEmpty_Click);
		}

		private void Page_Load(object sender, EventArgs e)
		{
			// The picker writes its booleans as "True" or "False".
			txtTime.Visible = ("" + Request.QueryString["editTime"]).ToLower() == "true";
			btnEmpty.Visible = ("" + Request.QueryString["allowempty"]).ToLower() == "true";
			btnOK.Text = ResMan.GetString("Calendar.OK");
			btnEmpty.Text = ResMan.GetString("Calendar.Empty");

			if (!IsPostBack)
			{
				// An empty or unreadable seldate opens the calendar on now.
				DateTime selDate;
				if (!DateTime.TryParse(Request.QueryString["seldate"], out selDate))
				{
					selDate = DateTime.Now;
				}
				calDate.SelectedDate = selDate.Date;
				calDate.VisibleDate = selDate.Date;
				txtTime.Text = selDate.ToString("HH:mm:ss");
			}
		}

		private void btnOK_Click(object sender, EventArgs e)
		{
			// An unreadable time leaves the window open with the time box as typed.
			DateTime time = DateTime.MinValue;
			if (txtTime.Visible && !DateTime.TryParse(txtTime.Text, out time))
			{
				return;
			}

			// The picker formats the value as its SelectedDateTime writes it into its text box.
			DateTimePicker picker = new DateTimePicker();
			picker.EditTime = txtTime.Visible;
			picker.SelectedDateTime = calDate.SelectedDate + time.TimeOfDay;
			WriteValue(picker.DateTimeTextBox.Text);
		}

		private void btnEmpty_Click(object sender, EventArgs e)
		{
			WriteValue("");
		}

		private void WriteValue(string value)
		{
			ltlScript.Text = "<script type=\"text/javascript\">";
			ltlScript.Text += "window.opener.document.getElementById('" + HttpUtility.JavaScriptStringEncode(Request.QueryString["controlid"]) + "').value = '" + value + "'; window.close();";
			ltlScript.Text += "</script>";
		}

		protected override void OnInit(EventArgs e)
		{
			InitializeComponent();
			base.OnInit(e);
		}
	}
}
