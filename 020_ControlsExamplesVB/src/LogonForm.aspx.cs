/*
 * An ASP.NET page that holds one logon control. The constructor subscribes Init and Load, Init
 * runs InitializeComponent ahead of Load, and the control sits in a private field behind a
 * protected virtual property.
 */
using System;
using System.Runtime.CompilerServices;

namespace ControlsExamplesVB
{
    public partial class LogonForm : System.Web.UI.Page
    {
        public LogonForm()
        {
            this.Load += new EventHandler(Page_Load);
            this.Init += new EventHandler(Page_Init);
        }

        private global::Kentico.CMS.CMSControls.LogonForm _LogonForm1;

        private void InitializeComponent()
        {
        }

        protected virtual global::Kentico.CMS.CMSControls.LogonForm LogonForm1
        {
            // The lock covers assignment only, and it is taken on the page instance; the getter
            // returns the field unlocked.
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _LogonForm1 = value;
            }
            get
            {
                return _LogonForm1;
            }
        }

        /// <summary>
        /// Init fires before Load, so this step completes first.
        /// </summary>
        private void Page_Init(object sender, EventArgs e)
        {
            InitializeComponent();
        }

        private void Page_Load(object sender, EventArgs e)
        {
        }
    }
}
