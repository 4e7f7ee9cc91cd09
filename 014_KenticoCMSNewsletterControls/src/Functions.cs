using System;
using System.Configuration;
using System.Web;

namespace Kentico.CMS.NewsletterControls
{
    /// <summary>
    /// Culture helper functions.
    /// </summary>
    public class Functions
    {
        #region "Culture resolver"
        
        /// <summary>
        /// Checks if web site uses multilanguage support.
        /// </summary>
        public static bool UseMultilingualSupport()
        {
            // The comparison ignores case and surrounding spaces, unlike the exact "true" match in
            // the dialog.
            if (Microsoft.VisualBasic.Strings.Trim(Microsoft.VisualBasic.Strings.LCase(ConfigurationManager.AppSettings["CMSUseMultilingualSupport"] + "")) == "true")
            {
                // Multilanguage support
                return true;
            }

            return false;
        }


        /// <summary>
        /// Removes culture specification from the alias path.
        /// </summary>
        /// <param name="aliasPath">Alias path</param>
        public static string RemoveCultureFromAliasPath(string aliasPath)
        {
            if (UseMultilingualSupport())
            {
                // Remove culture from the alias path
                return aliasPath.Substring(aliasPath.Split('/')[1].Length + 1);
            }
            
            return aliasPath;
        }


        /// <summary>
        /// Removes culture specification from the relative URL path.
        /// </summary>
        /// <param name="path">URL path</param>
        public static string RemoveCultureFromPath(string path)
        {
            string result = null;
            // Appending "" turns null into an empty string, but Split on it then has no second
            // element and the index throws.
            path = path + "";

            if (Microsoft.VisualBasic.Strings.Trim(Microsoft.VisualBasic.Strings.LCase(ConfigurationManager.AppSettings["CMSUseMultilingualSupport"] + "")) == "true")
            {
                result = path.Substring(path.Split('/')[1].Length + 1);
            }
            else
            {
                result = path;
            }

            return result;
        }


        /// <summary>
        /// Gets actual preferred culture.
        /// </summary>
        public static string GetPreferredCulture()
        {
            // Preferred culture of the content
            if (HttpContext.Current.Session["CMSPreferredCulture"] == null)
            {
                // Preferred culture is based on the cookie value
                if ((HttpContext.Current.Request.Cookies["CMSPreferredCulture"] != null) && (HttpContext.Current.Request.Cookies["CMSPreferredCulture"].Value != ""))
                {
                    // The result is cached in session, so later cookie changes do not take effect
                    // for the rest of the session.
                    HttpContext.Current.Session["CMSPreferredCulture"] = HttpContext.Current.Request.Cookies["CMSPreferredCulture"].Value;
                }
                // Preferred culture is based on the default web site culture
                else
                {
                    // Falls back to the configured default culture, which may itself be null.
                    HttpContext.Current.Session["CMSPreferredCulture"] = ConfigurationManager.AppSettings["CMSDefaultCultureCode"];
                }
            }

            return Convert.ToString(HttpContext.Current.Session["CMSPreferredCulture"]);
        }
        #endregion
    }
}
