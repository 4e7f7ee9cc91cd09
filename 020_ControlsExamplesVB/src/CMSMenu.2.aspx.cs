using System;
using System.Runtime.CompilerServices;

namespace ControlsExamplesVB
{
    public partial class CMSMenu : System.Web.UI.Page
    {
        public CMSMenu()
        {
            this.Load += new EventHandler(Page_Load);
            this.Init += new EventHandler(Page_Init);
        }

        private void InitializeComponent()
        {
        }

        protected virtual global::Kentico.CMS.CMSControls.CMSMenu CMSMenu1
        {
            get
            {
                return _CMSMenu1;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _CMSMenu1 = value;
            }
        }

        private void Page_Init(object sender, EventArgs e)
        {
            InitializeComponent();
        }

        private void Page_Load(object sender, EventArgs e)
        {
            CMSMenu1.MenuControl.Layout = global::Kentico.CMS.skmMenuControl.MenuLayout.Vertical;
            CMSMenu1.HighlightedNodePath = "/products";
        }
    }
}
