using System;
using System.Runtime.CompilerServices;

namespace ControlsExamplesVB
{
    public partial class QueryDataList : System.Web.UI.Page
    {
        public QueryDataList()
        {
            this.Init += new EventHandler(Page_Init);
            this.Load += new EventHandler(Page_Load);
        }

        private void InitializeComponent()
        {
        }

        protected virtual global::Kentico.CMS.CMSControls.QueryDataList QueryDataList1
        {
            get
            {
                return _QueryDataList1;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _QueryDataList1 = value;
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
