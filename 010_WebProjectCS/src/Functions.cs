/*
 * Static helpers shared by the site's pages: they read settings from appSettings, build a
 * TreeProvider tied to the current user, run permission checks through a TreeSecurityProvider, and
 * build the page's title and meta tags from page data looked up by alias path. The user ID lives
 * in the session under "CMSUserID"; SetCurrentUserID fills it, GetUserID calls SetCurrentUserID
 * when needed, and GetTreeProvider reads the ID through GetUserID, so every provider built here
 * carries the session's user. The three tag builders choose an alias path the same way and all
 * read through GetPageInfoDR, which keeps found rows in the ASP.NET cache.
 */
using System;
using System.Data;
using System.Configuration;
using System.Web;

using Kentico.CMS.DataEngine;
using Kentico.CMS.TreeEngine;
using Kentico.CMS.UrlRewritingEngine;

namespace WebProjectCS
{
    public class Functions
    {
        /// <summary>
        /// Returns connection string.
        /// </summary>
        public static string GetConnectionString()
        {
            // The appSettings indexer gives null when the key is absent.
            return ConfigurationSettings.AppSettings["CMSConnectionString"];
        }

        /// <summary>
        /// Returns TreeProvider
        /// </summary>
        public static TreeProvider GetTreeProvider()
        {
            // A new provider is built on each call, so it always reflects the session's user ID at
            // that moment.
            TreeProvider tree = new TreeProvider();
            tree.Connection.ConnectionString = GetConnectionString();
            // GetUserID may run a database query of its own, which uses the connection string read
            // from the same setting.
            tree.UserID = GetUserID();
            
            return tree;
        }

        /// <summary>
        /// Gets current user ID.
        /// </summary>
        public static int GetUserID()
        {
            // Get user ID from session.
            if ((HttpContext.Current.Session["CMSUserID"] == null) || (HttpContext.Current.User.Identity.Name == ""))
            {
                // Set user level public as default
                WebProjectCS.Functions.SetCurrentUserID(HttpContext.Current.User.Identity.Name);
            }

            // The unboxing cast works only when the stored value is a boxed int, as the -1
            // fallback is. For an anonymous user the identity name is empty, so the lookup above
            // runs again on every call.
            return (int)HttpContext.Current.Session["CMSUserID"];
        }          

        /// <summary>
        /// Return physical path to files
        /// </summary>
        public static string GetFilesPath()
        {
            // The configured folder is mapped against the current request, so HttpContext.Current
            // must be available.
            return HttpContext.Current.Server.MapPath(ConfigurationSettings.AppSettings["CMSFilesFolder"]);
        }

        /// <summary>
        /// Checks permissions for specified resource
        /// </summary>
        public static bool IsAuthorizedPerResource(string resourceName, string permissionName)
        {
            // A fresh provider per check means the user ID is read from the session at the time of
            // the check; the same holds for the other two checks.
            TreeProvider tree = WebProjectCS.Functions.GetTreeProvider();

            // Get user's permissions through the security provider
            TreeSecurityProvider security = new TreeSecurityProvider(tree);

            // Check specified permission
            return security.IsAuthorizedPerResource(resourceName, permissionName);
        }

        /// <summary>
        /// Checks permissions for specified node
        /// </summary>
        public static bool IsAuthorizedPerNode(string path, TreePathTypeEnum pathType, NodePermissionsEnum permission)
        {
            TreeProvider tree = WebProjectCS.Functions.GetTreeProvider();
            
            // Get user's permissions through the security provider
            TreeSecurityProvider security = new TreeSecurityProvider(tree);

            // Check specified permission
            return security.IsAuthorizedPerNode(path, pathType, permission);
        }

        /// <summary>
        /// Checks permission for specified document type (class).
        /// </summary>
        public static bool IsAuthorizedPerClass(string className, string permissionName)
        {
            TreeProvider tree = WebProjectCS.Functions.GetTreeProvider();
            
            // Get user's permissions through the security provider
            TreeSecurityProvider security = new TreeSecurityProvider(tree);

            // Check specified permission
            return security.IsAuthorizedPerClass(className, permissionName);
        }

        /// <summary>
        /// Sets current userID.
        /// </summary>
        public static void SetCurrentUserID(string userName)
        {
            GeneralConnection cn = new GeneralConnection(WebProjectCS.Functions.GetConnectionString());

            // Only row 0 is used: column 0 holds the parameter name and column 1 its value, while
            // column 2 is left unset.
            object[,] parameters = new object[1, 3];
            parameters[0, 0] = "@UserName";
            parameters[0, 1] = userName;

            // Load user information
            DataSet userData = cn.ExecuteQuery("CMS.User.selectbyusername", parameters);

            // Only the first matching row is used.
            if ((userData.Tables[0].Rows.Count > 0))
            {
                HttpContext.Current.Session["CMSUserID"] = userData.Tables[0].Rows[0]["UserID"];
            }
            else
            {
                // A name with no matching row stores -1, so GetUserID always finds a value after
                // this call.
                HttpContext.Current.Session["CMSUserID"] = -1;
            }
        }

        /// <summary>
        /// Redirects to access denied page
        /// </summary>
        public static void RedirectToAccessDenied(string resourceName, string permissionName)
        {
            // The resource and permission names are passed to the access denied page under cmsdesk
            // as query-string values.
            HttpContext.Current.Response.Redirect("~/cmsdesk/accessdenied.aspx?resource=" + resourceName + "&permission=" + permissionName);
        }

        /// <summary>
        /// Gets current alisa path.
        /// </summary>
        public static string GetAliasPath()
        {
            // The query value is appended straight after the base setting. For example, a base of
            // "/Site" and aliaspath "/Products" give "/Site/Products". A missing value
            // concatenates as empty.
            return (ConfigurationSettings.AppSettings["CMSWebSiteBaseAliasPath"] + HttpContext.Current.Request.QueryString["aliaspath"]);
        }

        /// <summary>
        /// Return title Tag.
        /// </summary>
        public static string GetPageTitleTag(string defaultAliasPath)
        {
            string str;

            // Read title from page default
            DataRow dr;
            // The default path is used only when aliaspath is present but empty. When the
            // parameter is absent the indexer returns null, which is not equal to "", so the else
            // branch runs with the empty string.
            if ((HttpContext.Current.Request.QueryString["aliaspath"] == "")) 
            {
                dr = GetPageInfoDR(ConfigurationSettings.AppSettings["CMSWebSiteBaseAliasPath"] + defaultAliasPath);
            }
            else
            {
                // Here the query value is used as given, without the base alias path prefix.
                dr = GetPageInfoDR(HttpContext.Current.Request.QueryString["aliaspath"] + "");
            }

            // Both a missing page and a null title column fall back to an empty string.
            if (((dr != null))
                && (dr["MenuItemPageTitle"] != DBNull.Value))
            {
                str = (string) dr["MenuItemPageTitle"];
            }
            else
            {
                str = "";
            }

            // The text is HTML-encoded, so stored markup cannot break out of the tag; with no data
            // the result is "<title></title>".
            return "<title>" + HttpContext.Current.Server.HtmlEncode(str) + "</title>";
        }

        /// <summary>
        /// Return Meta Description Tag.
        /// </summary>
        public static string GetPageMetaDescriptionTag(string defaultAliasPath)
        {
            string str;

            // Read description from page default
            DataRow dr;
            if ((HttpContext.Current.Request.QueryString["aliaspath"] == ""))
            {
                dr = GetPageInfoDR(ConfigurationSettings.AppSettings["CMSWebSiteBaseAliasPath"] + defaultAliasPath);
            }
            else
            {
                dr = GetPageInfoDR(HttpContext.Current.Request.QueryString["aliaspath"] + "");
            }

            if (((dr != null))
                && (dr["MenuItemPageDescription"] != DBNull.Value))
            {
                str = (string) dr["MenuItemPageDescription"];
            }
            else
            {
                str = "";
            }

            // The encoded text also sits inside a double-quoted attribute, so encoding the quote
            // character keeps the attribute intact.
            return "<meta name=\"description\" content=\"" + HttpContext.Current.Server.HtmlEncode(str) + "\"/>";
        }

        /// <summary>
        /// Return Meta KeyWords Tag.
        /// </summary>
        public static string GetPageMetaKeyWordsTag(string defaultAliasPath)
        {
            string str;

            // Read keywords from page default
            DataRow dr;
            if ((HttpContext.Current.Request.QueryString["aliaspath"] == ""))
            {
                dr = GetPageInfoDR(ConfigurationSettings.AppSettings["CMSWebSiteBaseAliasPath"] + defaultAliasPath);
            }
            else
            {
                dr = GetPageInfoDR(HttpContext.Current.Request.QueryString["aliaspath"] + "");
            }

            if (((dr != null))
                && (dr["MenuItemPageKeyWords"] != DBNull.Value))
            {
                str = (string) dr["MenuItemPageKeyWords"];
            }
            else
            {
                str = "";
            }

            return "<meta name=\"keywords\" content=\"" + HttpContext.Current.Server.HtmlEncode(str) + "\"/>";
        }

        /// <summary>
        /// Return all SEO tags.
        /// </summary>
        public static string GetPageTags(string defaultAliasPath)
        {
            // The output order is title, keywords, then description. Each builder does its own
            // lookup, so the second and third read the cached row when the first one cached it.
            return GetPageTitleTag(defaultAliasPath) + "\n" + GetPageMetaKeyWordsTag(defaultAliasPath) + "\n" + GetPageMetaDescriptionTag(defaultAliasPath);
        }

        /// <summary>
        /// Return page description rows.
        /// </summary>
        private static DataRow GetPageInfoDR(string aliasPath)
        {
            // The parameter array is allocated even when the row comes from the cache.
            object[,] parameters = new object[1, 3];

            // Load page info data only if not in cache
            if (HttpContext.Current.Cache.Get("cmspageinfo_" + aliasPath.ToLower()) == null)
            {
                // The cache key is lower-cased, so paths that differ only in case share one entry.
                // Callers always build the argument by concatenation, so aliasPath is never null
                // here.
                GeneralConnection cn = new GeneralConnection(WebProjectCS.Functions.GetConnectionString());

                parameters[0, 0] = "@AliasPath";
                // Callers pass the full alias path.
                parameters[0, 1] = aliasPath;

                DataSet pageInfoData = cn.ExecuteQuery("cms.menuitem.selectmenuitemfromaliaspath", parameters);

                // Add page data into a cache
                if ((pageInfoData.Tables[0].Rows.Count > 0))
                {
                    int cacheMinutes;

                    if (ConfigurationSettings.AppSettings["CMSCachePageInfoMinutes"] != null)
                    {
                        // int.Parse throws when the setting is not a whole number.
                        cacheMinutes = int.Parse(ConfigurationSettings.AppSettings["CMSCachePageInfoMinutes"]);
                    }
                    else
                    {
                        // A missing setting gives zero minutes, which sets the expiry at the
                        // moment of insertion.
                        cacheMinutes = 0;
                    }

                    // The expiry is absolute: the entry is dropped after the set minutes however
                    // often it is read.
                    HttpContext.Current.Cache.Insert("cmspageinfo_" + aliasPath.ToLower(), pageInfoData.Tables[0].Rows[0], null, DateTime.Now.AddMinutes(cacheMinutes), System.Web.Caching.Cache.NoSlidingExpiration);
                }

                if ((pageInfoData.Tables[0].Rows.Count > 0))
                {
                    return pageInfoData.Tables[0].Rows[0];
                }
                else
                {
                    // No row was found, so this returns whatever the cache holds for the key. On
                    // this path that is null unless another request stored the key in between.
                    return (DataRow) HttpContext.Current.Cache.Get("cmspageinfo_" + aliasPath.ToLower());
                }
            }

            // Cache hit. The entry can still expire between the check above and this read, so
            // callers must handle null, which the tag builders do.
            return (DataRow) HttpContext.Current.Cache.Get("cmspageinfo_" + aliasPath.ToLower());
        }

        /// <summary>
        /// Remove culture from path if enabled.
        /// </summary>
        public static string RemoveCultureFromPath(string path)
        {
            string tempStr = "";

            // Ensure max compatibility
            path = path + "";

            // The setting is compared trimmed and case-insensitively, and a missing setting counts
            // as off.
            if (((ConfigurationSettings.AppSettings["CMSUseMultilingualSupport"] + "").ToLower().Trim() == "true"))
            {
                // Drops the first path segment. For example, "/en-us/Products/Phones" splits into
                // "", "en-us", "Products" and "Phones"; "en-us" has length 5, so Substring(6)
                // gives "/Products/Phones". A path with no slash has no element 1, and the index
                // throws.
                tempStr = path.Substring((path.Split('/')[1].Length + 1));
            }
            else
            {
                tempStr = path;
            }

            return tempStr;
        }
    }
}
