using System;
using System.Runtime.CompilerServices;

namespace ControlsExamplesVB
{
    public partial class CMSSearch : System.Web.UI.Page
    {
        public CMSSearch()
        {
            this.Load += new EventHandler(Page_Load);
            this.Init += new EventHandler(Page_Init);
        }

        private void InitializeComponent()
        {
        }

        protected virtual global::Kentico.CMS.CMSControls.CMSSearchDialog CMSSearchDialog1
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _CMSSearchDialog1 = value;
            }
            get
            {
                return _CMSSearchDialog1;
            }
        }

        protected virtual global::Kentico.CMS.CMSControls.CMSSearchResults CMSSearchResults1
        {
            get
            {
                return _CMSSearchResults1;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _CMSSearchResults1 = value;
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
