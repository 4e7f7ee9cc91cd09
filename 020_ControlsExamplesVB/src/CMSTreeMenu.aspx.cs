/*
 * An ASP.NET page that holds one tree menu control. The constructor wires Init and Load, Init runs
 * InitializeComponent ahead of Load, and the menu is kept in a private field behind a virtual
 * property.
 */
using System;
using System.Runtime.CompilerServices;

namespace ControlsExamplesVB
{
    public partial class CMSTreeMenu : System.Web.UI.Page
    {
        public CMSTreeMenu()
        {
            this.Load += new EventHandler(Page_Load);
            this.Init += new EventHandler(Page_Init);
        }

        private global::Kentico.CMS.CMSControls.CMSTreeMenu _CMSTreeMenu1;

        private void InitializeComponent()
        {
        }

        protected virtual global::Kentico.CMS.CMSControls.CMSTreeMenu CMSTreeMenu1
        {
            // Assignment takes a lock on the page instance, but the getter below takes none.
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _CMSTreeMenu1 = value;
            }
            get
            {
                return _CMSTreeMenu1;
            }
        }

        /// <summary>
        /// Raised by the page lifecycle before Load, so InitializeComponent always runs first.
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
