/*
 * An ASP.NET page that holds one site map control. The constructor subscribes Init and Load
 * handlers, Init calls InitializeComponent, and the control lives in a private field read and
 * written through a protected virtual property.
 */
using System;
using System.Runtime.CompilerServices;

namespace ControlsExamplesVB
{
    public partial class CMSSiteMap : System.Web.UI.Page
    {
        public CMSSiteMap()
        {
            this.Load += new EventHandler(Page_Load);
            this.Init += new EventHandler(Page_Init);
        }

        private global::Kentico.CMS.CMSControls.CMSSiteMap _CMSSiteMap1;

        private void InitializeComponent()
        {
        }

        protected virtual global::Kentico.CMS.CMSControls.CMSSiteMap CMSSiteMap1
        {
            get
            {
                return _CMSSiteMap1;
            }
            // Only the write is synchronized, and it locks on the page instance; reads go straight
            // to the field.
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _CMSSiteMap1 = value;
            }
        }

        /// <summary>
        /// Handles the Init event wired in the constructor and runs before Page_Load.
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
