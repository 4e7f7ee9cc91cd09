/*
 * Returns localized text for a key from one resource file, which is created lazily on the first
 * call made during an HTTP request. Outside a request, the thread's culture picks the language.
 * Inside a request, the session culture does, and it is seeded once from an app setting or a fixed
 * fallback.
 */
namespace Kentico.CMS.Form
{
    /// <summary>
    /// Returns localized strings from the form resource file.
    /// </summary>
    public class ResMan
    {
        /// <summary>
        /// Created once and then shared by all callers; it stays null until a call runs within a
        /// request.
        /// </summary>
        private static Kentico.ResourceManager.FileResourceManager mResMan;
        static ResMan()
        { }

        public static string GetString(string stringName)
        {
            if (mResMan == null)
            {
                if (System.Web.HttpContext.Current == null)
                {
                    // Without a request the file path can't be mapped, so the key itself is
                    // returned.
                    return stringName;
                }

                mResMan = new Kentico.ResourceManager.FileResourceManager(System.Web.HttpContext.Current.Server.MapPath("~/cms_resources/Kentico-CMS-SeldaTia.resx"));
            }

            if (System.Web.HttpContext.Current == null)
            {
                return mResMan.GetString(stringName, System.Threading.Thread.CurrentThread.CurrentCulture.ToString());
            }

            if (System.Web.HttpContext.Current.Session["CMSPreferredCulture"] == null)
            {
                // An empty setting counts as absent, so the fallback culture is stored instead.
                if ((System.Configuration.ConfigurationManager.AppSettings["CMSDefaultCultureCode"] != null)
                    && (System.Configuration.ConfigurationManager.AppSettings["CMSDefaultCultureCode"] + "" != ""))
                {
                    System.Web.HttpContext.Current.Session["CMSPreferredCulture"] = System.Configuration.ConfigurationManager.AppSettings["CMSDefaultCultureCode"];
                }
                else
                {
                    System.Web.HttpContext.Current.Session["CMSPreferredCulture"] = "en-us";
                }
            }
            return mResMan.GetString(stringName, System.Convert.ToString(System.Web.HttpContext.Current.Session["CMSPreferredCulture"]));
        }
    }
}
