using System;
using System.Runtime.CompilerServices;

namespace ControlsExamplesVB
{
    public partial class CMSRepeater : System.Web.UI.Page
    {
        public CMSRepeater()
        {
            this.Load += new EventHandler(Page_Load);
            this.Init += new EventHandler(Page_Init);
        }

        private void InitializeComponent()
        {
        }

        protected virtual global::Kentico.CMS.CMSControls.CMSRepeater CMSRepeater1
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _CMSRepeater1 = value;
            }
            get
            {
                return _CMSRepeater1;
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
