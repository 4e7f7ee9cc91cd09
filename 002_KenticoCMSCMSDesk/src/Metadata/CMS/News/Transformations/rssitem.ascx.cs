/*
 * Code-behind for an RSS item transformation that provides MakeAbsolute, which turns
 * application-relative or root-relative URLs into absolute ones using the current request's
 * scheme, host and port.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;

namespace Kentico.CMS.CMSDesk.Metadata.CMS.News.Transformations
{
    public partial class rssitem : UserControl
    {
        private void Page_Load(object sender, EventArgs e)
        {
        }

        public string MakeAbsolute(string relativeUrl)
        {
            relativeUrl = ResolveUrl(relativeUrl);

            if (relativeUrl.StartsWith("/"))
            {
                string absoluteUrl = Microsoft.VisualBasic.Strings.Left(HttpContext.Current.Request.Url.AbsoluteUri, Microsoft.VisualBasic.Strings.Len(HttpContext.Current.Request.Url.AbsoluteUri) - Microsoft.VisualBasic.Strings.Len(HttpContext.Current.Request.Url.PathAndQuery));
                if (!absoluteUrl.EndsWith("/"))
                {
                    absoluteUrl += "/";
                }
                return absoluteUrl + relativeUrl.TrimStart('/');
            }
            else
                return relativeUrl;
        }

        protected override void OnInit(EventArgs e)
        {
            InitializeComponent();
            base.OnInit(e);
        }

        private void InitializeComponent()
        {
            this.Load += new EventHandler(this.Page_Load);
        }
    }
}
