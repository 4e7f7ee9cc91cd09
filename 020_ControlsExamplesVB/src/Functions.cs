/*
 * Static helpers that turn a document alias path into an application URL using app settings and
 * the current request. GetUrl runs the path through RemoveCultureFromAliasPath,
 * RemoveBaseAliasPath and AddUrlExtension, then adds a URL path prefix from GetUrlPrefix, puts the
 * application path in front and path-encodes the result. The two-argument GetUrl skips the first
 * two steps when a stored URL path is given. Settings are read anew on every call, and GetUrl and
 * GetUrlPrefix need HttpContext.Current, so they only work inside a request.
 */
using System;
using System.Configuration;
using System.Web;

namespace ControlsExamplesVB
{
    /// <summary>
    /// Summary description for Functions.
    /// </summary>
    public class Functions
    {
        //*****************************************************************************
        //This functions tells if UseMultiligualSupport in web.config is set to true
        //*****************************************************************************
        public static bool UseMultilingualSupport()
        {
            // The + "" turns a missing key into an empty string; the comparison ignores case and
            // surrounding spaces, so " True " counts as on and any other value, missing included,
            // as off.
            if ((ConfigurationSettings.AppSettings["CMSUseMultilingualSupport"] + "").Trim().ToLower() == true.ToString().ToLower())
            {
                return true;
            }
            return false;
        }

        //*****************************************************************************
        //This functions removes culture code from document's AliasPath
        //*****************************************************************************

        public static string RemoveCultureFromAliasPath(object aliasPath)
        {
            // Convert.ToString gives an empty string for DBNull too, so null, DBNull and empty
            // input all return an empty string.
            if (aliasPath == null || Convert.ToString(aliasPath) + "" == "")
            {
                return "";
            }
            else
            {
                string AliasPath = Convert.ToString(aliasPath);
                if (UseMultilingualSupport())
                {
                    // Drops the first path segment: "/en-us/products" splits into "", "en-us",
                    // "products", so Substring(5 + 1) gives "/products".
                    return AliasPath.Substring(AliasPath.Split('/')[1].Length + 1);
                }
                else
                {
                    return AliasPath;
                }
            }
        }

        //*****************************************************************************
        //This functions removes the web site base alias path from document's AliasPath
        //*****************************************************************************

        public static string RemoveBaseAliasPath(string aliasPath)
        {
            // aliasPath must not be null. The match ignores case and needs a slash after the base,
            // so with base "/site", "/Site/news" becomes "/news" while "/sitemap" is kept; a
            // missing base setting turns the test into "/" and a leading-slash path comes back
            // unchanged.
            if (aliasPath.ToLower().StartsWith(((ConfigurationSettings.AppSettings["CMSWebSiteBaseAliasPath"] + "/").ToLower())))
            {
                return aliasPath.Substring(((ConfigurationSettings.AppSettings["CMSWebSiteBaseAliasPath"]) + "").Length);
            }
            else
            {
                return aliasPath;
            }
        }

        //*****************************************************************************
        //This functions adds the url extension
        //*****************************************************************************

        public static  string AddUrlExtension (string path)
        {
            // The extension setting is trimmed and lowercased before use; when it is missing or
            // blank the path is returned as is.
            if (ConfigurationSettings.AppSettings["CMSFriendlyURLStyle"] != null && ConfigurationSettings.AppSettings["CMSFriendlyURLStyle"].Trim().ToLower() != "")
            {
                // Root forms get no extension; with ".aspx" configured, "/news" becomes
                // "/news.aspx".
                if (path == "/" || path == "~" || path == "~/" || path == "~/.")
                    return path;
                else
                    return path + ConfigurationSettings.AppSettings["CMSFriendlyURLStyle"].Trim().ToLower();
            }
            else
            {
                return path;
            }

        }

        //*********************************************************************************
        //This function gets url prefix
        //*********************************************************************************

        public static string GetUrlPrefix()
        {
            string param = ConfigurationSettings.AppSettings["CMSDefaultUrlPathPrefix"];
            // A urlpathprefix query string value overrides the CMSDefaultUrlPathPrefix setting,
            // even an empty one, which then yields an empty result.
            if (HttpContext.Current.Request.QueryString["urlpathprefix"]!=null)
            {
                param = HttpContext.Current.Request.QueryString["urlpathprefix"];
            }
            if (param == string.Empty || param == null) return "";
            return param.Trim();
        }

        //*****************************************************************************
        //This function transforms aliasPath to url
        //*****************************************************************************

        public static string GetUrl(object aliasPath)
        {
            string url = null;
            if (aliasPath == null)
            {
                url = "/";
            }
            else url = Convert.ToString(aliasPath);

            url = Functions.RemoveCultureFromAliasPath(url);
            url = Functions.RemoveBaseAliasPath(url);
            url = Functions.AddUrlExtension(url);
            // The prefix is added only to non-root URLs and only while CMSDefaultUrlPathPrefix is
            // non-blank; then a non-empty query string prefix wins over the setting.
            if (url + "" != "" && url != "/")
            {
                if (ConfigurationSettings.AppSettings["CMSDefaultUrlPathPrefix"] != null && ConfigurationSettings.AppSettings["CMSDefaultUrlPathPrefix"].Trim() + "" != "")
                {
                    if (Functions.GetUrlPrefix() == "")
                    {
                        url = "/" + ConfigurationSettings.AppSettings["CMSDefaultUrlPathPrefix"].Trim() + url;
                    }
                    else
                    {
                        url = "/" + Functions.GetUrlPrefix() + url;
                    }
                }
            }
            // Avoids a double slash: a root application path "/" adds nothing, while "/app" turns
            // "/shop/news.aspx" into "/app/shop/news.aspx".
            if (HttpContext.Current.Request.ApplicationPath.EndsWith("/") == true)
            {
                url = HttpContext.Current.Request.ApplicationPath.Substring(0, HttpContext.Current.Request.ApplicationPath.Length - 1) + url;
            }
            else
            {
                url = HttpContext.Current.Request.ApplicationPath + url;
            }

            // UrlPathEncode encodes characters such as spaces in the path.
            return HttpContext.Current.Server.UrlPathEncode(url);
        }

        //*****************************************************************************
        //This function transforms aliasPath to url
        //*****************************************************************************

        public static string GetUrl(object aliasPath, object urlPath)
        {
            string url = null;
            // A non-null, non-DBNull urlPath is used as stored, skipping culture and base
            // stripping; extension, prefix and application path are still applied.
            if (urlPath == null || urlPath == DBNull.Value)
            {
                if (aliasPath == null)
                {
                    url = "/";
                }
                else url = Convert.ToString(aliasPath);
                url = Functions.RemoveCultureFromAliasPath(url);
                url = Functions.RemoveBaseAliasPath(url);
            }
            else
            {
                url = Convert.ToString(urlPath);
            }

            url = Functions.AddUrlExtension(url);

            if (url + "" != "" && url != "/")
            {
                if (ConfigurationSettings.AppSettings["CMSDefaultUrlPathPrefix"] != null && ConfigurationSettings.AppSettings["CMSDefaultUrlPathPrefix"].Trim() + "" != "")
                {
                    if (Functions.GetUrlPrefix() == "")
                    {
                        url = "/" + ConfigurationSettings.AppSettings["CMSDefaultUrlPathPrefix"].Trim() + url;
                    }
                    else
                    {
                        url = "/" + Functions.GetUrlPrefix() + url;
                    }
                }
            }

            if (HttpContext.Current.Request.ApplicationPath.EndsWith("/") == true)
            {
                url = HttpContext.Current.Request.ApplicationPath.Substring(0, HttpContext.Current.Request.ApplicationPath.Length - 1) + url;
            }
            else
            {
                url = HttpContext.Current.Request.ApplicationPath + url;
            }
            return HttpContext.Current.Server.UrlPathEncode(url);
        }
    }
}
