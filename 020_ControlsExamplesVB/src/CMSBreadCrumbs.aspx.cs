/*
 * An ASP.NET page that holds one breadcrumb control. The constructor subscribes the Init and Load
 * handlers, Init runs InitializeComponent before Load, and the control is reached through a
 * property backed by a private field.
 */
using System;
using System.Runtime.CompilerServices;

namespace ControlsExamplesVB
{
    public partial class CMSBreadCrumbs : System.Web.UI.Page
    {
        public CMSBreadCrumbs()
        {
            // Subscribing in the constructor attaches both handlers before the page lifecycle
            // raises Init and then Load.
            this.Load += new EventHandler(Page_Load);
            this.Init += new EventHandler(Page_Init);
        }

        private global::Kentico.CMS.CMSControls.CMSBreadCrumbs _CMSBreadCrumbs1;

        private void InitializeComponent()
        {
        }

        protected virtual global::Kentico.CMS.CMSControls.CMSBreadCrumbs CMSBreadCrumbs1
        {
            get
            {
                return _CMSBreadCrumbs1;
            }
            // Synchronized locks the page instance for the setter only, so the getter reads the
            // field without that lock.
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _CMSBreadCrumbs1 = value;
            }
        }

        private void Page_Init(object sender, EventArgs e)
        {
            InitializeComponent();
        }

        private void Page_Load(object sender, EventArgs e)
        {
        }
    }
}
