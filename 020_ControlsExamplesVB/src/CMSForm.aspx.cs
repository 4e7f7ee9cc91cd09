/*
 * An ASP.NET page that holds one form control. The constructor hooks Init and Load, Init calls
 * InitializeComponent, and the form is stored in a private field behind a virtual property with a
 * synchronized setter.
 */
using System;
using System.Runtime.CompilerServices;

namespace ControlsExamplesVB
{
    public partial class CMSForm : System.Web.UI.Page
    {
        public CMSForm()
        {
            this.Load += new EventHandler(Page_Load);
            this.Init += new EventHandler(Page_Init);
        }

        private global::Kentico.CMS.Form.CMSForm _CMSForm1;

        private void InitializeComponent()
        {
        }

        /// <summary>
        /// Because the property is protected virtual, a derived page can replace how the form is
        /// stored or returned.
        /// </summary>
        protected virtual global::Kentico.CMS.Form.CMSForm CMSForm1
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _CMSForm1 = value;
            }
            get
            {
                return _CMSForm1;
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
