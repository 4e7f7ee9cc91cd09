using System;
using System.Runtime.CompilerServices;

namespace ControlsExamplesVB
{
    public partial class CMSDataList : System.Web.UI.Page
    {
        public CMSDataList()
        {
            this.Init += new EventHandler(Page_Init);
            this.Load += new EventHandler(Page_Load);
        }

        private void InitializeComponent()
        {
        }

        protected virtual global::Kentico.CMS.CMSControls.CMSDataList CMSDataList1
        {
            get
            {
                return _CMSDataList1;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _CMSDataList1 = value;
            }
        }

        private void Page_Init(object sender, EventArgs e)
        {
            InitializeComponent();
        }

        private void Page_Load(object sender, EventArgs e)
        {
            this.files = System.Configuration.ConfigurationSettings.AppSettings["CMSFilesFolder"];
        }
    }
}
