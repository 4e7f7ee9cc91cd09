using System;
using System.Runtime.CompilerServices;

namespace ControlsExamplesVB
{
    public partial class BasicDataList : System.Web.UI.Page
    {
        public BasicDataList()
        {
            this.Init += new EventHandler(Page_Init);
            this.Load += new EventHandler(Page_Load);
        }

        private void InitializeComponent()
        {
        }

        protected virtual global::Kentico.CMS.CMSControls.BasicDataList BasicDataList1
        {
            get
            {
                return _BasicDataList1;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _BasicDataList1 = value;
            }
        }

        private void Page_Init(object sender, EventArgs e)
        {
            InitializeComponent();
        }

        private void Page_Load(object sender, EventArgs e)
        {
            System.Data.SqlClient.SqlConnection conn = new System.Data.SqlClient.SqlConnection();
            conn.ConnectionString = System.Configuration.ConfigurationSettings.AppSettings["CMSConnectionString"];

            System.Data.SqlClient.SqlDataAdapter adap = new System.Data.SqlClient.SqlDataAdapter("SELECT * FROM MobileStore_Phone ORDER BY PhoneName", conn);
            System.Data.DataSet ds = new System.Data.DataSet();
            adap.Fill(ds);

            this.BasicDataList1.DataSource = ds;

            this.files = System.Configuration.ConfigurationSettings.AppSettings["CMSFilesFolder"];
        }
    }
}
