using System;
using System.Data;
using System.Web;
using System.Web.UI.HtmlControls;
using Kentico.ResourceManager;


namespace Kentico.CMS.Staging
{
	/// <summary>
	/// Gets resource strings from resx file.
	/// </summary>
    public class ResMan
    {
        private static FileResourceManager mResMan;


        /// <summary>
        /// Gets resource strings from resx file.
        /// </summary>
        /// <param name="stringName">Key in a resource file</param>
        /// <returns>String</returns>
        public static string GetString(string stringName)
        {
            // The manager is created once per process and shared by all requests without locking.
            // Lookups always use the configured default culture, not the user's culture.
            if (mResMan == null)
            {
                // Initialize the resource file
                mResMan = new FileResourceManager(HttpContext.Current.Server.MapPath("~/cms_resources/Kentico-CMS-CMSDesk.resx"));
            }

            return mResMan.GetString(stringName, Functions.GetDefaultCulture());
        }
    }
}
