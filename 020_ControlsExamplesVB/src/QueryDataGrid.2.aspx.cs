using System;
using System.Runtime.CompilerServices;

namespace ControlsExamplesVB
{
    public partial class QueryDataGrid : System.Web.UI.Page
    {
        public QueryDataGrid()
        {
            this.Load += new EventHandler(Page_Load);
            this.Init += new EventHandler(Page_Init);
        }

        private void InitializeComponent()
        {
        }

        protected virtual global::Kentico.CMS.CMSControls.QueryDataGrid QueryDataGrid1
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _QueryDataGrid1 = value;
            }
            get
            {
                return _QueryDataGrid1;
            }
        }

        protected virtual global::Kentico.CMS.CMSControls.QueryDataGrid QueryDataGrid2
        {
            get
            {
                return _QueryDataGrid2;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _QueryDataGrid2 = value;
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
