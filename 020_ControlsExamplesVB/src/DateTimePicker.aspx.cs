/*
 * Sample page that writes the date and time picked in DateTimePicker1 into the lblSelectedValue
 * label when Button1 is clicked. The constructor registers Page_Init and an empty Page_Load, and
 * Page_Init only calls the empty InitializeComponent. The click handler is attached solely through
 * the Button1 property setter, so the button must be assigned through that property for clicks to
 * reach Button1_Click.
 */
using System;
using System.ComponentModel;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

namespace ControlsExamplesVB
{
	public class DateTimePicker : System.Web.UI.Page
	{
		public DateTimePicker()
		{
			this.Init += new System.EventHandler(Page_Init);
			this.Load += new System.EventHandler(Page_Load);
		}
		
		private void InitializeComponent()
		{    
			
		}
		
		private void Page_Init(object sender, System.EventArgs e)
		{
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
		}
		
		#region Page member declarations

		private Label _Label1;
		private Button _Button1;
		private Kentico.CMS.CMSControls.DateTimePicker _DateTimePicker1;
		private Label _lblSelectedValue;

		protected virtual Label Label1
		{
			get
			{
				return _Label1;
			}
			set
			{
				_Label1 = value;
			}
		}

		protected virtual Button Button1
		{
			set
			{
				// Detaching before reassigning keeps Button1_Click subscribed to one button only,
				// with no duplicate subscriptions; a null value leaves no handler attached.
				if (_Button1 != null)
				{
					_Button1.Click -= new EventHandler(Button1_Click);
				}
				_Button1 = value;
				if (_Button1 != null)
				{
					_Button1.Click += new EventHandler(Button1_Click);
				}
			}
			get
			{
				return _Button1;
			}
		}

		protected virtual Kentico.CMS.CMSControls.DateTimePicker DateTimePicker1
		{
			get
			{
				return _DateTimePicker1;
			}
			set
			{
				_DateTimePicker1 = value;
			}
		}

		protected virtual Label lblSelectedValue
		{
			get
			{
				return _lblSelectedValue;
			}
			set
			{
				_lblSelectedValue = value;
			}
		}
		#endregion

		private void Page_Load(object sender, System.EventArgs e)
		{
		}

		private void Button1_Click(object sender, System.EventArgs e)
		{
			// SelectedDateTime is turned into text with the Visual Basic runtime's date-to-string
			// conversion, so the label's format follows that conversion rather than a format
			// chosen here.
			lblSelectedValue.Text = Microsoft.VisualBasic.CompilerServices.StringType.FromDate(DateTimePicker1.SelectedDateTime);
		}
	}
}
