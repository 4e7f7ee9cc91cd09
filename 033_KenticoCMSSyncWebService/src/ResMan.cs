using Kentico.ResourceManager;

namespace Kentico.CMS.SyncWebService
{
    /// <summary>
    /// Resource manager helper class
    /// </summary>
    public class ResMan
    {
        /// <summary>
        /// One shared instance is used for every request of the application domain.
        /// </summary>
        private static FileResourceManager mResMan = null;

        /// <summary>
        /// Gets the value of the localized resource with given key.
        /// </summary>
        /// <param name="stringName">The key of the resource</param>
        public static string GetString(string stringName)
        {
            // The unsynchronized lazy initialization can build more than one instance under
            // concurrent first calls, and the last one assigned wins.
            if (mResMan == null)
            {
                mResMan = new FileResourceManager(System.Web.HttpContext.Current.Server.MapPath("~/cms_resources/Kentico-CMS-CMSDesk.resx"));
            }
            // Strings are always looked up in the configured default culture, not in the user's
            // preferred UI culture.
            return mResMan.GetString(stringName, Functions.GetDefaultCulture());
        }
    }
}
