/*
 * An ASP.NET page with no controls of its own. Its constructor wires Init, which calls
 * InitializeComponent, and Load.
 */
using System;

namespace ControlsExamplesVB
{
    /// <summary>
    /// Unlike the other pages, this class is not partial and declares no control field.
    /// </summary>
    public class Header : System.Web.UI.Page
    {
        public Header()
        {
            this.Load += new EventHandler(Page_Load);
            this.Init += new EventHandler(Page_Init);
        }

        private void InitializeComponent()
        {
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
