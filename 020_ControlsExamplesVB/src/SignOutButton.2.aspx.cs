using System;
using System.Runtime.CompilerServices;

namespace ControlsExamplesVB
{
    public partial class SignOutButton : System.Web.UI.Page
    {
        public SignOutButton()
        {
            this.Load += new EventHandler(Page_Load);
            this.Init += new EventHandler(Page_Init);
        }

        private void InitializeComponent()
        {
        }

        protected virtual global::Kentico.CMS.CMSControls.SignOutButton SignOutButton1
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _SignOutButton1 = value;
            }
            get
            {
                return _SignOutButton1;
            }
        }

        protected virtual System.Web.UI.WebControls.Label lblUserName
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                _lblUserName = value;
            }
            get
            {
                return _lblUserName;
            }
        }

        private void Page_Init(object sender, EventArgs e)
        {
            InitializeComponent();
        }

        private void Page_Load(object sender, EventArgs e)
        {
            lblUserName.Text = User.Identity.Name;
        }
    }
}
