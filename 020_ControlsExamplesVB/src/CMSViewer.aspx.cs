/*
 * An ASP.NET page that holds one viewer control. The constructor subscribes the Init and Load
 * handlers, and Init calls InitializeComponent before Load. The viewer is reached through a
 * protected virtual property over a private field.
 */
using System;
using System.Runtime.CompilerServices;

namespace ControlsExamplesVB
{
    public partial class CMSViewer : System.Web.UI.Page
    {
        public CMSViewer()
        {
            this.Load += new EventHandler(Page_Load);
            this.Init += new EventHandler(Page_Init);
        }

        private global::Kentico.CMS.CMSControls.CMSViewer _CMSViewer1;

        private void InitializeComponent()
        {
        }

        protected virtual global::Kentico.CMS.CMSControls.CMSViewer CMSViewer1
        {
            get
            {
                return _CMSViewer1;
            }
            // Synchronized serializes writes on this page instance, while reads of the field are
            // not locked.
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _CMSViewer1 = value;
            }
        }

        /// <summary>
        /// Runs at Init, which comes before the Load handler wired beside it.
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
