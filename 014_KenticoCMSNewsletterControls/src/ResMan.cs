using System.CodeDom.Compiler;
using System.Resources;
using System.Runtime.CompilerServices;
using System.Text;
using System.Web;

using Kentico.ResourceManager;

namespace Kentico.CMS.NewsletterControls
{
    /// <summary>
    /// Local resource class.
    /// </summary>
    public class ResMan
    {
        /// <summary>
        /// File resource manager.
        /// </summary>
        private static FileResourceManager mResMan;


        /// <summary>
        /// Returns string value.
        /// </summary>
        /// <param name="stringName">Name of the string</param>
        public static string GetString(string stringName)
        {
            // Init
            if (mResMan == null)
            {
                // If context does not exists (standalone use)
                if (HttpContext.Current == null)
                {
                    // Without an HTTP context the key itself is returned and nothing is cached, so
                    // a later call with context still loads the file.
                    return stringName;
                }

                // The manager is created once per application domain and shared by all requests.
                mResMan = new FileResourceManager(HttpContext.Current.Server.MapPath("~/cms_resources/Kentico-CMS-NewsletterControls.resx"));
            }

            // Get string
            return mResMan.GetString(stringName, Functions.GetPreferredCulture());
        }
    }
}
