using Kentico.ResourceManager;

namespace Kentico.CMS.CMSDesk
{
    public class ResMan
    {
        /// <summary>
        /// The manager is created lazily and shared by all requests. Concurrent first calls may
        /// each create one, and the last assignment is kept.
        /// </summary>
        static FileResourceManager mResMan;


        /// <summary>
        /// Returns string value for specified resource key.
        /// </summary>
        /// <param name="stringName">Resource key string name</param>
        public static string GetString(string stringName)
        {
            if (mResMan == null)
            {
                // The path is resolved with the current HTTP context, so the first call must
                // happen during a request.
                mResMan = new FileResourceManager(System.Web.HttpContext.Current.Server.MapPath("~/cms_resources/Kentico-CMS-CMSDesk.resx"));
            }

            return mResMan.GetString(stringName, Functions.GetPreferredUICulture().ToString());
        }
    }
}
