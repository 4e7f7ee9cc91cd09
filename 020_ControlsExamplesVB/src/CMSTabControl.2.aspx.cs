using System;
using System.Runtime.CompilerServices;

namespace ControlsExamplesVB
{
    public partial class CMSTabControl : System.Web.UI.Page
    {
        public CMSTabControl()
        {
            this.Load += new EventHandler(Page_Load);
            this.Init += new EventHandler(Page_Init);
        }

        private void InitializeComponent()
        {
        }

        protected virtual global::Kentico.CMS.CMSControls.CMSTabControl CMSTabControl1
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _CMSTabControl1 = value;
            }
            get
            {
                return _CMSTabControl1;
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
