/*
 * An ASP.NET page that holds one data grid control. The constructor wires Init and Load to private
 * handlers, and Init calls InitializeComponent. The grid is exposed as an overridable property
 * over a private field.
 */
using System;
using System.Runtime.CompilerServices;

namespace ControlsExamplesVB
{
    public partial class CMSDataGrid : System.Web.UI.Page
    {
        public CMSDataGrid()
        {
            this.Load += new EventHandler(Page_Load);
            this.Init += new EventHandler(Page_Init);
        }

        private global::Kentico.CMS.CMSControls.CMSDataGrid _CMSDataGrid1;

        private void InitializeComponent()
        {
        }

        protected virtual global::Kentico.CMS.CMSControls.CMSDataGrid CMSDataGrid1
        {
            // The setter runs under a lock on this page instance, but the getter takes no lock.
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _CMSDataGrid1 = value;
            }
            get
            {
                return _CMSDataGrid1;
            }
        }

        /// <summary>
        /// This is raised before Page_Load, so anything InitializeComponent sets up is ready when
        /// Load runs.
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
