/*
 * An ASP.NET page that holds one query repeater control. Its constructor wires the Init and Load
 * handlers, Init calls InitializeComponent before Load, and the repeater is stored in a private
 * field exposed through an overridable property.
 */
using System;
using System.Runtime.CompilerServices;

namespace ControlsExamplesVB
{
    public partial class QueryRepeater : System.Web.UI.Page
    {
        public QueryRepeater()
        {
            this.Load += new EventHandler(Page_Load);
            this.Init += new EventHandler(Page_Init);
        }

        private global::Kentico.CMS.CMSControls.QueryRepeater _QueryRepeater1;

        private void InitializeComponent()
        {
        }

        protected virtual global::Kentico.CMS.CMSControls.QueryRepeater QueryRepeater1
        {
            get
            {
                return _QueryRepeater1;
            }
            // Writes lock the page instance through Synchronized, but reads do not, so only
            // assignments are serialized.
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _QueryRepeater1 = value;
            }
        }

        /// <summary>
        /// Wired in the constructor and raised before Page_Load in the page lifecycle.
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
