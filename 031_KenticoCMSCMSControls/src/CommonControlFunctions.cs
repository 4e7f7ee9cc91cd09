namespace Kentico.CMS.CMSControls
{

    /// <summary>
    /// Common helper functions used by the controls.
    /// </summary>
    public class CommonControlFunctions
    {
        /// <summary>
        /// Resolves macros in the given source text
        /// </summary>
        /// <param name="sourceText">Source text</param>
        /// <param name="dr">Datarow containing the replacement values</param>
        /// <returns>Returns replaced string</returns>
        public static string ResolveMacros(string sourceText, System.Data.DataRow dr)
        {
            string[,] changedStrings = null;
            string txt = null;
            int i = 0;
            // Handle empty rows
            if (dr == null)
            {
                return "";
            }

            // Quick test if there is any macro to replace
            if (Microsoft.VisualBasic.Strings.InStr(sourceText, "{%", Microsoft.VisualBasic.CompareMethod.Binary) == 0)
            {
                return sourceText;
            }
            // Get macros from text and check if we have the replacements
            changedStrings = GetReplacedStrings(sourceText, dr);
            // if we don't have anything to replace, just return source text
            if (changedStrings == null)
            {
                return sourceText;
            }
            // We have all needed data to replace, so specify the string to replace
            txt = sourceText;
            // Replace the macros
            for (i = changedStrings.GetLowerBound(0); i <= changedStrings.GetUpperBound(0); i++)
            {
                txt = Microsoft.VisualBasic.Strings.Replace(txt, "{%" + changedStrings[i, 0] + "%}", Microsoft.VisualBasic.Strings.Replace(changedStrings[i, 1] + "", "'", "\\'", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary), 1, -1, Microsoft.VisualBasic.CompareMethod.Binary);
            }

            return txt;
        }


        /// <summary>
        /// Resolves macros in the given source text
        /// </summary>
        /// <param name="dr">Datarow containing the replacement values</param>
        /// <param name="columnName">Column name which that contains the source string</param>
        /// <returns>Returns replaced string</returns>
        public static string ResolveMacros(System.Data.DataRow dr, string columnName)
        {
            string sourceText = null;
            string[,] changedStrings = null;
            string txt = null;
            int i = 0;
            // Handle empty rows and columns
            if (dr == null || System.Convert.ToString(dr[columnName]) + "" == "")
            {
                return "";
            }
            sourceText = System.Convert.ToString(dr[columnName]) + "";
            // Quick test if there is any macro to replace
            if (Microsoft.VisualBasic.Strings.InStr(sourceText, "{%", Microsoft.VisualBasic.CompareMethod.Binary) == 0)
            {
                return sourceText;
            }
            // Get macros from text and check if we have the replacements
            changedStrings = GetReplacedStrings(sourceText, dr);
            // if we don't have anything to replace, just return source text
            if (changedStrings == null)
            {
                return sourceText;
            }
            // We have all needed data to replace, so specify the string to replace
            txt = sourceText;
            // Replace the macros
            for (i = changedStrings.GetLowerBound(0); i <= changedStrings.GetUpperBound(0); i++)
            {
                txt = Microsoft.VisualBasic.Strings.Replace(txt, "{%" + changedStrings[i, 0] + "%}", Microsoft.VisualBasic.Strings.Replace(changedStrings[i, 1] + "", "'", "\\'", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary), 1, -1, Microsoft.VisualBasic.CompareMethod.Binary);
            }

            return txt;

        }


        /// <summary>
        /// Gets all the replacable strings in the specified text
        /// </summary>
        /// <param name="txt">Source text</param>
        /// <returns></returns>
        protected static string GetReplacableStrings(string txt)
        {
            // ; string SELECT statement ;
            string result = ";";
            System.Text.RegularExpressions.Regex srx = null;
            System.Text.RegularExpressions.Match srxMatch = null;
            // Create regular expression to get the strings between regional tags
            srx = new System.Text.RegularExpressions.Regex(@"\{%(?<1>[^%]*)\%}", System.Text.RegularExpressions.RegexOptions.IgnoreCase | System.Text.RegularExpressions.RegexOptions.Compiled);
            // Update currnet match
            srxMatch = srx.Match(txt);
            // Process all matched items in text
            while (srxMatch.Success)
            {
                // Check if it already not catched
                if (Microsoft.VisualBasic.Strings.InStr(result, ";" + srxMatch.Groups[1].Value + ";", Microsoft.VisualBasic.CompareMethod.Binary) == 0)
                {
                    // Attach all the SELECTS to one string devided by semicolons
                    result = result + srxMatch.Groups[1].Value + ";";
                }
                // Update current match
                srxMatch = srxMatch.NextMatch();
            }
            // remove first semicolon
            result = result.Substring(1);
            // remove last semicolon
            if (result.Length > 0)
            {
                result = result.Substring(0, result.Length - 1);
            }
            return result;
        }


        /// <summary>
        /// Gets the replaced strings for the macros in the given text
        /// </summary>
        /// <param name="txt">Source text</param>
        /// <param name="dr">DataRow containing the replacement values</param>
        /// <returns>Returns array with string and value to replace</returns>
        protected static string[,] GetReplacedStrings(string txt, System.Data.DataRow dr)
        {
            string[] selects = null;
            string[,] results = null;
            string selectString = GetReplacableStrings(txt);
            int lowerBoundGroups = 0;
            int i;

            // parse the string into the array
            selects = selectString.Split(';');

            // initialize the array
            results = new string[selects.GetUpperBound(0) + 1, 2];

            // define lower group bound
            i = 0;

            // perform query for all items
            lowerBoundGroups = selects.GetLowerBound(0);
            for (i = lowerBoundGroups; i <= selects.GetUpperBound(0); i++)
            {
                if (selects[i] + "" != "" && dr.Table.Columns.Contains(selects[i]))
                {
                    results[i, 0] = selects[i];
                    results[i, 1] = System.Convert.ToString(dr[selects[i]]) + "";
                }
            }

            return results;
        }




        /// <summary>
        /// Function to check whether multilingual support is enabled.
        /// </summary>
        public static bool UseMultilingualSupport()
        {
            if ((System.Configuration.ConfigurationManager.AppSettings["CMSUseMultilingualSupport"] + "").ToLower() == "true")
            {
                return true;
            }
            else
            {
                return false;
            }

        }


        /// <summary>
        /// Function to remove culture from alias path
        /// </summary>
        /// <param name="aliasPath">Aliaspath</param>
        public static string RemoveCultureFromAliasPath(string aliasPath)
        {
            if (UseMultilingualSupport())
            {
                return aliasPath.Substring(aliasPath.Split('/')[1].Length + 1);
            }
            else
            {
                return aliasPath;
            }

        }


        /// <summary>
        /// Gets Preferred culture code from viewstate or session or system settings.
        /// </summary>
        /// <param name="viewState">Viewstate</param>
        public static string GetPreferredCultureCode(System.Web.UI.StateBag viewState)
        {
            string res = "";
            if (viewState["PreferredCultureCode"] == null)
            {
                // Session["CMSPreferredCulture"] alwayts contains correct value
                if (System.Web.HttpContext.Current != null)
                {
                    if (System.Web.HttpContext.Current.Session["CMSPreferredCulture"] != null && System.Convert.ToString(System.Web.HttpContext.Current.Session["CMSPreferredCulture"]) + "" != "")
                    {
                        res = System.Convert.ToString(System.Web.HttpContext.Current.Session["CMSPreferredCulture"]);
                    }
                    else
                    {
                        // Otherwise get system default
                        res = System.Configuration.ConfigurationManager.AppSettings["CMSDefaultCultureCode"];
                    }
                }
            }
            else
            {
                res = System.Convert.ToString(viewState["PreferredCultureCode"]);
            }
            return res;
        }


        /// <summary>
        /// Selects the menu items according to given criteria.
        /// </summary>
        /// <param name="path">Path specification</param>
        /// <param name="pathType">Specifies how path parameter has to understood</param>
        /// <param name="where">Where condition</param>
        /// <param name="orderBy">Order by statement</param>
        /// <param name="maxRelativeLevel">Max relative level (maximal lebvel of child nodes)</param>
        /// <param name="selectOnlyPublished">Indicates whether only published nodes should be selected</param>
        public static System.Data.DataSet SelectMenuItems(Kentico.CMS.TreeEngine.TreeProvider treeProvider, string path, Kentico.CMS.TreeEngine.TreePathTypeEnum pathType, string where, string orderBy, int maxRelativeLevel, bool selectOnlyPublished)
        {
            System.Data.DataSet tree = null;
            string dataWhere = null;
            string tableName = null;
            int level = 0;
            int maxlevel = 0;
            tableName = "cms.tree";
            if (orderBy + "" == "")
            {
                orderBy = "NodeName";
            }
            switch (pathType)
            {
                case Kentico.CMS.TreeEngine.TreePathTypeEnum.ID:
                    {
                        if (where + "" == "")
                        {
                            dataWhere = " IDPath LIKE '" + Microsoft.VisualBasic.Strings.Replace(path, "'", "''", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary) + "'";
                        }
                        else
                        {
                            dataWhere = " (IDPath LIKE '" + Microsoft.VisualBasic.Strings.Replace(path, "'", "''", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary) + "') AND (" + where + ") ";
                        }
                        break;
                    }
                case Kentico.CMS.TreeEngine.TreePathTypeEnum.ALIAS:
                    {
                        if (treeProvider.CombineWithDefaultCulture)
                        {
                            dataWhere = " (AliasPath LIKE N'" + path.Replace("'", "''") + "') or (AliasPath LIKE N'/" + treeProvider.GetDefaultCultureCode().Replace("'", "''") + path.Substring(path.Split('/')[1].Length + 1).Replace("'", "''") + "') ";
                        }
                        else
                        {
                            dataWhere = " (AliasPath LIKE N'" + path.Replace("'", "''") + "') ";
                        }
                        if (where + "" != "")
                        {
                            dataWhere = " (" + dataWhere + ") AND (" + where + ") ";
                        }
                        break;
                    }
                case Kentico.CMS.TreeEngine.TreePathTypeEnum.NAME:
                    {
                        if (where + "" == "")
                        {
                            dataWhere = " NamePath LIKE N'" + Microsoft.VisualBasic.Strings.Replace(path, "'", "''", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary) + "'";
                        }
                        else
                        {
                            dataWhere = " (NamePath LIKE N'" + Microsoft.VisualBasic.Strings.Replace(path, "'", "''", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary) + "') AND (" + where + ") ";
                        }
                        break;
                    }
            }
            level = path.Split('/').GetUpperBound(0);
            if (maxRelativeLevel >= 0)
            {
                maxlevel = level + maxRelativeLevel - 1;
                dataWhere = " ( " + dataWhere + " )  AND (NodeLevel <= '" + maxlevel.ToString() + "') ";
            }

            if (selectOnlyPublished)
            {
                dataWhere = " ( " + dataWhere + " ) AND ( published = 1) ";
            }


            tree = treeProvider.Connection.ExecuteQuery("CMS.MenuItem.SelectCombinedMenuItemsByPath", null, dataWhere, orderBy);
            if ((pathType == Kentico.CMS.TreeEngine.TreePathTypeEnum.ALIAS) && treeProvider.CombineWithDefaultCulture)
            {
                tree = treeProvider.FilterOutLocalizedVersions(tree, (path).Split('/')[1]);
            }

            tree.Tables[0].TableName = Microsoft.VisualBasic.Strings.LCase(tableName);
            return tree;
        }


        /// <summary>
        /// Gets the url for specified aliasPath.
        /// </summary>
        /// <param name="aliasPath">Alias path</param>
        public static string GetUrlForAliasPath(string aliasPath)
        {
            string tmpAliasPath = "";
            string url = "";
            aliasPath = aliasPath + "";

            // Check if aliaspath is base aliaspath, then destroy it so it returns root
            if (aliasPath.ToLower() == (System.Configuration.ConfigurationManager.AppSettings["CMSWebSiteBaseAliasPath"] + "").ToLower())
            {
                aliasPath = "";
            }
            // Otherwise check whether it starts with base aliaspath  and destroy it
            else if (aliasPath.ToLower().StartsWith(((System.Configuration.ConfigurationManager.AppSettings["CMSWebSiteBaseAliasPath"] + "/")).ToLower()))
            {
                aliasPath = aliasPath.Substring((System.Configuration.ConfigurationManager.AppSettings["CMSWebSiteBaseAliasPath"] + "").Length);
            }


            // Check whether there is set friendly url style (.aspx, .htm...)
            tmpAliasPath = aliasPath;
            if (System.Configuration.ConfigurationManager.AppSettings["CMSFriendlyURLStyle"] != null && ((System.Configuration.ConfigurationManager.AppSettings["CMSFriendlyURLStyle"].Trim().ToLower() + "") != ""))
            {
                if (tmpAliasPath == "/" | (tmpAliasPath + "") == "")
                {
                    url = tmpAliasPath;
                }
                else
                {
                    url = tmpAliasPath + System.Configuration.ConfigurationManager.AppSettings["CMSFriendlyURLStyle"].Trim().ToLower();
                }
            }
            else
            {
                url = tmpAliasPath;
            }
            url = System.Web.HttpUtility.UrlDecode(url);

            // If show culture in url is enabled, append it in url
            if (((url + "") != "") && (url != "/") && (System.Configuration.ConfigurationManager.AppSettings["CMSDefaultUrlPathPrefix"] != null && ((System.Configuration.ConfigurationManager.AppSettings["CMSDefaultUrlPathPrefix"].Trim() + "") != "")))
            {
                url = "/" + GetUrlPrefix() + url;
            }

            // If show application virtual path is not off, add it to the URL
            if (System.Configuration.ConfigurationManager.AppSettings["CMSWebApplicationVirtualPath"] != null && ((System.Configuration.ConfigurationManager.AppSettings["CMSWebApplicationVirtualPath"] + "") != "" & System.Configuration.ConfigurationManager.AppSettings["CMSWebApplicationVirtualPath"] != "/"))
            {
                url = System.Web.HttpUtility.UrlDecode(System.Configuration.ConfigurationManager.AppSettings["CMSWebApplicationVirtualPath"]) + url;
            }

            return url;
        }


        /// <summary>
        /// Gets the url for specified aliasPath.
        /// </summary>
        /// <param name="aliasPath">Alias path</param>
        /// <param name="urlPath">Url path</param>
        public static string GetUrlForAliasPath(string aliasPath, object urlPath)
        {
            string tmpAliasPath = "";
            string url = "";
            aliasPath = aliasPath + "";
            if ((urlPath == System.DBNull.Value) || (System.Convert.ToString(urlPath) + "" == ""))
            {
                // Check if aliaspath is base aliaspath, then destroy it so it returns root
                if (aliasPath.ToLower() == (System.Configuration.ConfigurationManager.AppSettings["CMSWebSiteBaseAliasPath"] + "").ToLower())
                {
                    aliasPath = "";
                }
                // Otherwise check whether it starts with base aliaspath  and destroy it
                else if (aliasPath.ToLower().StartsWith(((System.Configuration.ConfigurationManager.AppSettings["CMSWebSiteBaseAliasPath"] + "/")).ToLower()))
                {
                    aliasPath = aliasPath.Substring((System.Configuration.ConfigurationManager.AppSettings["CMSWebSiteBaseAliasPath"] + "").Length);
                }
            }
            else
            {
                aliasPath = System.Convert.ToString(urlPath);
            }

            // Check whether there is set friendly url style (.aspx, .htm...)
            tmpAliasPath = aliasPath;
            if (System.Configuration.ConfigurationManager.AppSettings["CMSFriendlyURLStyle"] != null && ((System.Configuration.ConfigurationManager.AppSettings["CMSFriendlyURLStyle"].Trim().ToLower() + "") != ""))
            {
                if (tmpAliasPath == "/" | (tmpAliasPath + "") == "")
                {
                    url = tmpAliasPath;
                }
                else
                {
                    url = tmpAliasPath + System.Configuration.ConfigurationManager.AppSettings["CMSFriendlyURLStyle"].Trim().ToLower();
                }
            }
            else
            {
                url = tmpAliasPath;
            }
            url = System.Web.HttpUtility.UrlDecode(url);

            // If show culture in url is enabled, append it in url
            if (((url + "") != "") && (url != "/") && (System.Configuration.ConfigurationManager.AppSettings["CMSDefaultUrlPathPrefix"] != null && ((System.Configuration.ConfigurationManager.AppSettings["CMSDefaultUrlPathPrefix"].Trim() + "") != "")))
            {
                url = "/" + GetUrlPrefix() + url;
            }

            // If show application virtual path is not off, add it to the URL
            if (System.Configuration.ConfigurationManager.AppSettings["CMSWebApplicationVirtualPath"] != null && ((System.Configuration.ConfigurationManager.AppSettings["CMSWebApplicationVirtualPath"] + "") != "" & System.Configuration.ConfigurationManager.AppSettings["CMSWebApplicationVirtualPath"] != "/"))
            {
                url = System.Web.HttpUtility.UrlDecode(System.Configuration.ConfigurationManager.AppSettings["CMSWebApplicationVirtualPath"]) + url;
            }


            return url;
        }

        /// <summary>
        /// Returns URL for specified alias path.
        /// </summary>
        /// <param name="aliasPath">Alias path</param>
        public static string AddBaseAliasPath(string aliasPath)
        {
            if ((aliasPath + "") == "")
            {
                return aliasPath;
            }
            else if (!aliasPath.ToLower().StartsWith((System.Configuration.ConfigurationManager.AppSettings["CMSWebSiteBaseAliasPath"] + "/").ToLower()) && aliasPath.ToLower() != (System.Configuration.ConfigurationManager.AppSettings["CMSWebSiteBaseAliasPath"] + "").ToLower())
            {
                return System.Configuration.ConfigurationManager.AppSettings["CMSWebSiteBaseAliasPath"] + aliasPath;
            }
            else
            {
                return aliasPath;
            }
        }


        /// <summary>
        /// Returns ~/[AppVirtualPath]/.
        /// </summary>
        public static string GetWebApplicationVirtualPath()
        {
            if (System.Configuration.ConfigurationManager.AppSettings["CMSWebApplicationVirtualPath"] == null || ((System.Configuration.ConfigurationManager.AppSettings["CMSWebApplicationVirtualPath"] + "") == ""))
            {
                return "~/.";
            }
            else
            {
                string returnPath = System.Configuration.ConfigurationManager.AppSettings["CMSWebApplicationVirtualPath"];
                if (returnPath.EndsWith("/"))
                    returnPath += ".";
                return returnPath;
            }
        }


        /// <summary>
        /// Adds application path to specified path.
        /// </summary>
        /// <param name="path">Path</param>
        public static string AddWebApplicationPath(string path)
        {
            // Url must start with slash
            if (!path.StartsWith("/"))
            {
                path = "/" + path;
            }

            string virtualPath = GetWebApplicationVirtualPath().TrimEnd('/');

            if ((virtualPath + "") == "")
            {
                return path;
            }
            else
            {
                return virtualPath + path;
            }
        }


        /// <summary>
        /// Gets the original alias path from the specified (duplicated) one.
        /// </summary>
        /// <param name="aliasPath">Duplicated alias path.</param>
        public static string GetMenuItemAliasPath(string aliasPath)
        {
            Kentico.CMS.DataEngine.GeneralConnection connTemp;
            System.Data.DataSet ds = null;

            // Check parameters
            if ((aliasPath + "") == "")
            {
                return null;
            }

            // Try to find the original item
            connTemp = new Kentico.CMS.DataEngine.GeneralConnection(Kentico.CMS.TreeEngine.Functions.GetConnectionString());
            object[,] queryParams = new object[1, 3] { { "@AliasPath", aliasPath, null } };
            ds = connTemp.ExecuteQuery("cms.menuitem.selectmenuitemfromaliaspath", queryParams);

            // If original item was found - return it
            if ((ds != null) && (ds.Tables.Count > 0) && (ds.Tables[0].Rows.Count > 0))
            {
                return ((string)ds.Tables[0].Rows[0]["AliasPath"]);
            }

            // Otherwise return null
            return null;
        }


        /// <summary>
        /// Gets Preferred culture code from session or CMSPreferredCulture cookie or system settings.
        /// </summary>
        /// <remarks>This method adds value into session if not already present.</remarks>
        public static string GetPreferredCulture()
        {
            // No culture selected yet - try to find it in cookies or get deafult
            if (System.Web.HttpContext.Current.Session["CMSPreferredCulture"] == null)
            {
                if (System.Web.HttpContext.Current.Request.Cookies["CMSPreferredCulture"] != null && (System.Web.HttpContext.Current.Request.Cookies["CMSPreferredCulture"].Value != ""))
                {
                    System.Web.HttpContext.Current.Session["CMSPreferredCulture"] = System.Web.HttpContext.Current.Request.Cookies["CMSPreferredCulture"].Value;
                }
                else
                {
                    System.Web.HttpContext.Current.Session["CMSPreferredCulture"] = System.Configuration.ConfigurationManager.AppSettings["CMSDefaultCultureCode"];
                }
            }

            return System.Convert.ToString(System.Web.HttpContext.Current.Session["CMSPreferredCulture"]);

        }

        /// <summary>
        /// Gets the url prefix.
        /// </summary>
        public static string GetUrlPrefix()
        {
            Microsoft.VisualBasic.Strings.Right(System.Web.HttpContext.Current.Request.Path, System.Web.HttpContext.Current.Request.Path.Length - Microsoft.VisualBasic.Strings.Len(System.Web.HttpContext.Current.Request.ApplicationPath));
            string prefix = System.Configuration.ConfigurationManager.AppSettings["CMSDefaultUrlPathPrefix"];
            if (System.Web.HttpContext.Current.Request.QueryString["urlpathprefix"] != null)
            {
                prefix = System.Web.HttpUtility.UrlEncode(System.Web.HttpContext.Current.Request.QueryString["urlpathprefix"].Trim()).Replace("+", "%20").Replace("'", "%27");
            }

            if (prefix == null || prefix == string.Empty)
            {
                prefix = "";
            }
            return prefix.Trim();
        }


        /// <summary>
        /// Gets the complete URL with application path using alias path as parameter.
        /// </summary>
        /// <param name="aliasPath">Alias path</param>
        public static string GetUrl(object aliasPath)
        {
            string url = null;
            if (aliasPath == (object)null || aliasPath == System.DBNull.Value)
            {
                url = "/";
            }
            else
            {
                url = System.Convert.ToString(aliasPath);
            }
            url = Kentico.CMS.TreeEngine.Functions.RemoveCultureFromAliasPath(url);
            url = Kentico.CMS.TreeEngine.Functions.RemoveBaseAliasPath(url);
            url = Kentico.CMS.TreeEngine.Functions.AddUrlExtension(url);
            // If show culture in url is enabled, append it in url
            if (((url + "") != "") && (url != "/") && (System.Configuration.ConfigurationManager.AppSettings["CMSDefaultUrlPathPrefix"] != null && ((System.Configuration.ConfigurationManager.AppSettings["CMSDefaultUrlPathPrefix"].Trim() + "") != "")))
            {
                if (Kentico.CMS.TreeEngine.Functions.GetUrlPrefix() == "")
                {
                    url = "/" + System.Configuration.ConfigurationManager.AppSettings["CMSDefaultUrlPathPrefix"].Trim() + url;
                }
                else
                {
                    url = "/" + Kentico.CMS.TreeEngine.Functions.GetUrlPrefix() + url;
                }
            }
            if ((System.Web.HttpContext.Current.Request.ApplicationPath.EndsWith("/")))
            {
                url = System.Web.HttpContext.Current.Request.ApplicationPath.Substring(0, System.Web.HttpContext.Current.Request.ApplicationPath.Length - 1) + url;
            }
            else
            {
                url = System.Web.HttpContext.Current.Request.ApplicationPath + url;
            }
            return System.Web.HttpContext.Current.Server.UrlPathEncode(url);
        }


        /// <summary>
        /// Gets the complete URL with application path using alias path or url path as parameter.
        /// </summary>
        /// <param name="aliasPath">Alias path</param>
        /// <param name="urlPath">Url path</param>
        public static string GetUrl(object aliasPath, object urlPath)
        {
            string url = null;
            if (urlPath == (object)null || urlPath == System.DBNull.Value || System.Convert.ToString(urlPath) == "")
            {
                if (aliasPath == (object)null || aliasPath == System.DBNull.Value)
                {
                    url = "/";
                }
                else
                {
                    url = System.Convert.ToString(aliasPath);
                }
                url = Kentico.CMS.TreeEngine.Functions.RemoveCultureFromAliasPath(url);
                url = Kentico.CMS.TreeEngine.Functions.RemoveBaseAliasPath(url);
            }
            else
            {
                url = System.Convert.ToString(urlPath);
            }
            url = Kentico.CMS.TreeEngine.Functions.AddUrlExtension(url);
            // If show culture in url is enabled, append it in url
            if (((url + "") != "") && (url != "/") && (System.Configuration.ConfigurationManager.AppSettings["CMSDefaultUrlPathPrefix"] != null && ((System.Configuration.ConfigurationManager.AppSettings["CMSDefaultUrlPathPrefix"].Trim() + "") != "")))
            {
                if (Kentico.CMS.TreeEngine.Functions.GetUrlPrefix() == "")
                {
                    url = "/" + System.Configuration.ConfigurationManager.AppSettings["CMSDefaultUrlPathPrefix"].Trim() + url;
                }
                else
                {
                    url = "/" + Kentico.CMS.TreeEngine.Functions.GetUrlPrefix() + url;
                }
            }
            if ((System.Web.HttpContext.Current.Request.ApplicationPath.EndsWith("/")))
            {
                url = System.Web.HttpContext.Current.Request.ApplicationPath.Substring(0, System.Web.HttpContext.Current.Request.ApplicationPath.Length - 1) + url;
            }
            else
            {
                url = System.Web.HttpContext.Current.Request.ApplicationPath + url;
            }
            return System.Web.HttpContext.Current.Server.UrlPathEncode(url);
        }

        /// <summary>
        /// Gets the URL of the menu item: the page template, the URL or the JavaScript of the menu
        /// item, or the URL of its alias path.
        /// </summary>
        /// <param name="control">Control that renders the link</param>
        /// <param name="dr">Menu item data row</param>
        /// <param name="useFriendlyUrls">Indicates whether a page template item links to its friendly URL</param>
        /// <param name="jsUrl">Receives the JavaScript of the menu item (the URL is then "#")</param>
        public static string GetMenuItemUrl(System.Web.UI.Control control, System.Data.DataRow dr, bool useFriendlyUrls, ref string jsUrl)
        {
            string url = null;
            // When the menu-item columns are missing, or all three link sources are DBNull,
            // the link falls back to the node's alias-path URL.
            if ((dr.Table.Columns["MenuItemPageTemplate"] == null) || ((dr["MenuItemPageTemplate"] == System.DBNull.Value) & (dr["MenuItemURL"] == System.DBNull.Value) & (dr["MenuItemJavaScript"] == System.DBNull.Value)))
            {
                // If MenuItemPageTemplate isn't found or all its properties are DBNull
                url = CommonControlFunctions.GetUrlForAliasPath(CommonControlFunctions.RemoveCultureFromAliasPath(System.Convert.ToString(dr["AliasPath"])), dr["UrlPath"]);
            }
            else
            {
                // Try to get URL from MenuItemPageTemplate
                if ((dr["MenuItemPageTemplate"] != System.DBNull.Value) && (Microsoft.VisualBasic.Strings.Trim(System.Convert.ToString(dr["MenuItemPageTemplate"])) + "" != ""))
                {
                    // Friendly URLs
                    if (useFriendlyUrls)
                    {
                        url = CommonControlFunctions.GetUrlForAliasPath(CommonControlFunctions.RemoveCultureFromAliasPath(System.Convert.ToString(dr["AliasPath"])), dr["UrlPath"]);
                    }
                    // If MenuItemPageTemplate is set
                    else
                    {
                        // Without friendly URLs, the template page receives the culture-free
                        // alias path through the aliaspath query parameter.
                        // HighlightedNodePath reads that same parameter.
                        url = control.ResolveUrl("~/" + System.Convert.ToString(dr["MenuItemPageTemplate"]) + "?aliaspath=" + CommonControlFunctions.RemoveCultureFromAliasPath(System.Convert.ToString(dr["AliasPath"])));
                    }
                }
                else
                {
                    // If MenuItemURL is set
                    if ((dr["MenuItemURL"] != System.DBNull.Value) && (Microsoft.VisualBasic.Strings.Trim(System.Convert.ToString(dr["MenuItemURL"])) + "" != ""))
                    {
                        string linkUrl = CommonControlFunctions.ResolveMacros(dr, "MenuItemURL");
                        // Handle path relative to the root
                        if ((linkUrl + "" != "") && linkUrl.StartsWith("~/"))
                        {
                            // Only the first "~" is replaced with the application root. For
                            // example, "~/a" under "/app" becomes "/app/a".
                            linkUrl = Microsoft.VisualBasic.Strings.Replace(linkUrl, "~", control.Page.Request.ApplicationPath, 1, -1, Microsoft.VisualBasic.CompareMethod.Binary);
                        }
                        url = linkUrl;
                    }
                    else
                    {
                        // MenuItemJavaScript is set
                        if ((dr["MenuItemJavaScript"] != System.DBNull.Value) && (Microsoft.VisualBasic.Strings.Trim(System.Convert.ToString(dr["MenuItemJavaScript"])) + "" != ""))
                        {
                            jsUrl = CommonControlFunctions.ResolveMacros(dr, "MenuItemJavaScript");

                            // Fill empty URL not to display id
                            url = "#";
                        }
                    }
                }
            }
            return url;
        }


        /// <summary>
        /// Loads the ASCX transformation as an item template. A name such as "app.cls.view" maps to
        /// "app/cls/Transformations/view.ascx" under the CMSMetadataFolder; it needs at least three
        /// dot-separated parts, and any further parts are ignored.
        /// </summary>
        /// <param name="page">Page that loads the template</param>
        /// <param name="transformationName">Transformation name in format application.class.transformation</param>
        public static System.Web.UI.ITemplate LoadTransformation(System.Web.UI.Page page, string transformationName)
        {
            string[] names = Microsoft.VisualBasic.Strings.Split(transformationName, ".", -1, Microsoft.VisualBasic.CompareMethod.Binary);
            string transformationWebPath = names[0] + "/" + names[1] + "/Transformations/" + names[2] + ".ascx";
            // The CMSMetadataFolder app setting must be present whenever a transformation name is set.
            return page.LoadTemplate(System.Configuration.ConfigurationManager.AppSettings["CMSMetadataFolder"].ToString() + "/" + transformationWebPath);
        }


        /// <summary>
        /// Selects the documents for the data controls and filters them by the read permission of the given user.
        /// </summary>
        /// <param name="treeProvider">Tree provider</param>
        /// <param name="path">Path of the documents</param>
        /// <param name="pathType">Path type; an alias path is made culture relative when multilingual support is on</param>
        /// <param name="preferredCultureCode">Culture code put before an alias path</param>
        /// <param name="className">Class name, empty for all documents</param>
        /// <param name="where">Where condition</param>
        /// <param name="orderBy">Order by expression</param>
        /// <param name="maxRelativeLevel">Max relative level, -1 for all levels</param>
        /// <param name="selectOnlyPublished">Indicates whether only published documents are selected</param>
        /// <param name="checkPermissionsForUserID">User whose read permission filters the result, 0 for none</param>
        public static System.Data.DataSet SelectDocuments(Kentico.CMS.TreeEngine.TreeProvider treeProvider, string path, Kentico.CMS.TreeEngine.TreePathTypeEnum pathType, string preferredCultureCode, string className, string where, string orderBy, int maxRelativeLevel, bool selectOnlyPublished, int checkPermissionsForUserID)
        {
            pathType = Kentico.CMS.TreeEngine.TreeProvider.GetPathType(path, pathType);
            // With culture en-us the path /news/% becomes /en-us/news/%
            if ((pathType == Kentico.CMS.TreeEngine.TreePathTypeEnum.AliasPath) && UseMultilingualSupport())
            {
                path = "/" + preferredCultureCode + path;
            }
            System.Data.DataSet ds = treeProvider.SelectNodes(path, pathType, className, where, orderBy, maxRelativeLevel, selectOnlyPublished);
            if (checkPermissionsForUserID != 0)
            {
                ds = new Kentico.CMS.TreeEngine.TreeSecurityProvider(treeProvider).FilterDataSetByPermissions(ds, Kentico.CMS.TreeEngine.NodePermissionsEnum.Read, checkPermissionsForUserID);
            }
            return ds;
        }


        /// <summary>
        /// Returns the data from the cache or loads them and caches them for cacheMinutes (absolute expiration).
        /// The default cache key joins the request URL, the preferred culture and the ClientID of the control.
        /// </summary>
        /// <param name="control">Control that shows the data</param>
        /// <param name="cacheMinutes">Minutes to cache the data, 0 loads them on every request</param>
        /// <param name="cacheItemName">Cache key, empty for the default key</param>
        /// <param name="loadData">Loads the data</param>
        public static object GetCachedData(System.Web.UI.Control control, int cacheMinutes, string cacheItemName, System.Func<object> loadData)
        {
            if (cacheMinutes == 0)
            {
                return loadData();
            }
            string cacheKey = cacheItemName;
            if (cacheKey + "" == "")
            {
                cacheKey = control.Page.Request.Url.ToString() + "|" + GetPreferredCulture() + "|" + control.ClientID;
            }
            object data = System.Web.HttpContext.Current.Cache[cacheKey];
            if (data == null)
            {
                data = loadData();
                if (data != null)
                {
                    System.Web.HttpContext.Current.Cache.Insert(cacheKey, data, null, Microsoft.VisualBasic.DateAndTime.Now.AddMinutes(cacheMinutes), System.Web.Caching.Cache.NoSlidingExpiration);
                }
            }
            return data;
        }

    }

}
