using System;
using System.Runtime.CompilerServices;

namespace ControlsExamplesVB
{
    public partial class BasicRepeater : System.Web.UI.Page
    {
        public BasicRepeater()
        {
            this.Load += new EventHandler(Page_Load);
            this.Init += new EventHandler(Page_Init);
        }

        private void InitializeComponent()
        {
        }

        protected virtual global::Kentico.CMS.CMSControls.BasicRepeater BasicRepeater1
        {
            get
            {
                return _BasicRepeater1;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _BasicRepeater1 = value;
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

            System.Data.SqlClient.SqlDataAdapter adap = new System.Data.SqlClient.SqlDataAdapter("select * from cms_user order by fullname", conn);
            System.Data.DataSet ds = new System.Data.DataSet();
            adap.Fill(ds);

            this.BasicRepeater1.DataSource = ds;
        }
    }
}
