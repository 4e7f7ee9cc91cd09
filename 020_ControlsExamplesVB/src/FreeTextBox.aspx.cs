/*
 * Sample page that takes the text entered in the txtBox1 editor and, on a btnShow click, writes it
 * HTML-encoded into the ltlText literal. Page_Init and Page_Load are registered in the constructor
 * but do no work. The btnShow property setter is the only place the click handler gets attached.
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
	public class FreeTextBox : System.Web.UI.Page
	{
		public FreeTextBox()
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

		private Button _btnShow;
		private Literal _ltlText;
		private FreeTextBoxControls.FreeTextBox _txtBox1;

		protected virtual Button btnShow
		{
			get
			{
				return _btnShow;
			}
			set
			{
				// Removing the handler from the previous button first stops a swapped-out button
				// from still triggering btnShow_Click.
				if (_btnShow != null)
				{
					_btnShow.Click -= new EventHandler(btnShow_Click);
				}
				
				_btnShow = value;
				if (_btnShow != null)
				{
					_btnShow.Click += new EventHandler(btnShow_Click);
				}
			}
		}

		protected virtual Literal ltlText
		{
			set
			{
				_ltlText = value;
			}
			get
			{
				return _ltlText;
			}
		}

		protected virtual FreeTextBoxControls.FreeTextBox txtBox1
		{
			set
			{
				_txtBox1 = value;
			}
			get
			{
				return _txtBox1;
			}
		}
		#endregion

		private void Page_Load(object sender, System.EventArgs e)
		{
		}

		private void btnShow_Click(object sender, System.EventArgs e)
		{
			// Encoding makes the editor's markup show as text instead of being rendered, e.g.
			// <b>hi</b> becomes &lt;b&gt;hi&lt;/b&gt;.
			ltlText.Text = Server.HtmlEncode(txtBox1.Text);
		}
	}
}
