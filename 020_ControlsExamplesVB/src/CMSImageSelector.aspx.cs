/*
 * Sample page that copies the image path chosen in the CMSImageSelector1 control into the
 * lblSelectedPath label when Button1 is clicked. The constructor registers Page_Init and
 * Page_Load, and both do no work beyond calling the empty InitializeComponent. The click handler
 * is attached only in the Button1 property setter, so clicks are handled only after a button is
 * assigned through that property.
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
	public class CMSImageSelector : System.Web.UI.Page
	{
		public CMSImageSelector()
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

		private Kentico.CMS.CMSControls.CMSImageSelector _CMSImageSelector1;
		private Label _lblSelectImage;
		private Label _lblSelectedPath;
		private Button _Button1;

		protected virtual Kentico.CMS.CMSControls.CMSImageSelector CMSImageSelector1
		{
			get
			{
				return _CMSImageSelector1;
			}
			set
			{
				_CMSImageSelector1 = value;
			}
		}

		protected virtual Label lblSelectImage
		{
			get
			{
				return _lblSelectImage;
			}
			set
			{
				_lblSelectImage = value;
			}
		}

		protected virtual Label lblSelectedPath
		{
			set
			{
				_lblSelectedPath = value;
			}
			get
			{
				return _lblSelectedPath;
			}
		}

		protected virtual Button Button1
		{
			get
			{
				return _Button1;
			}
			set
			{
				// Unhooks Button1_Click from the old button before replacing it, so a reassigned
				// button stops firing the handler and the new one gets it exactly once; assigning
				// null just removes it.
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
		}
		#endregion

		private void Page_Load(object sender, System.EventArgs e)
		{
		}

		private void Button1_Click(object sender, System.EventArgs e)
		{
			// ImagePath is read at click time, so the label shows whatever the selector holds when
			// the postback is processed.
			lblSelectedPath.Text = CMSImageSelector1.ImagePath;
		}
	}
}
