using System;
using Microsoft.VisualBasic;
using System.Configuration;
using System.IO;
using System.Web.Caching;
using System.Web;
using System.Data;
using Kentico.CMS.DataEngine;
using Kentico.CMS.TreeEngine;

namespace Kentico.CMS.UrlRewritingEngine
{
	public class UrlRewriter
	{
		protected static string[] ExcludedPaths;


		#region "URL rewriting functions"

		/// <summary>
		/// Rewrites the URL
		/// </summary>
		public static void RewriteUrl()
		{
			// The connection string is read from the CMSConnectionString app setting, not from the
			// connectionStrings section.
			RewriteUrl(ConfigurationManager.AppSettings["CMSConnectionString"]);
		}


		/// <summary>
		/// Rewrites the URL
		/// </summary>
		/// <param name="connectionString">Connection string</param>
		public static void RewriteUrl(string connectionString)
		{
			// If the URLs are not friendly, do nothing
			if (Strings.LCase(ConfigurationManager.AppSettings["CMSUseFriendlyURLs"] + "") == "false")
			{
				// Only the value "false" (any case) turns rewriting off, so a missing setting
				// leaves friendly URLs on.
				return;
			}

			string newQueryString = "";
			DataRow dr = null;
			string aliasPath = "";

			string defaultPath = null;
			string queryPath = null;

			newQueryString = GetNewQueryString();

			// Get the new query path
			queryPath = GetQueryPath();

			// A request for "/default" is served from the configured default alias path when one
			// is set.
			if (queryPath.ToLower() == "/default" && GetDefaultAliasPath() != "")
			{
				queryPath = GetDefaultAliasPath();
			}

			// Should we add url path prefix
			if ((ConfigurationManager.AppSettings["CMSDefaultUrlPathPrefix"] != null) && (ConfigurationManager.AppSettings["CMSDefaultUrlPathPrefix"].Trim() != "") && (queryPath.LastIndexOf('/') > 0))
			{
				// Strip the first segment into urlpathprefix, e.g. "/en/news/a" gives
				// urlpathprefix=en and "/news/a". The LastIndexOf('/') > 0 check above makes sure
				// a second segment remains.
				string urlPath = queryPath.Split('/')[1];
				queryPath = queryPath.TrimStart('/');
				queryPath = queryPath.Substring(queryPath.IndexOf('/'));
				if (newQueryString != "")
				{
					newQueryString += "&";
				}

				newQueryString += "urlpathprefix=" + urlPath;
			}

			// The exclusion check runs after the prefix is removed, so excluded folders are
			// matched without it.
			if (IsExcludedPath(queryPath))
			{
				return;
			}

			// Get the alias path
			aliasPath = GetAliasPathByUrlPath(queryPath, connectionString);
			// An empty result means no custom URL path matched, so the alias path is built from
			// the base alias path and the query path.
			if (aliasPath == "")
			{
				// Assign new path value
				aliasPath = ConfigurationManager.AppSettings["CMSWebSiteBaseAliasPath"] + queryPath;
				// The default path is taken before the culture is added, so the aliaspath
				// parameter never carries a culture segment.
				defaultPath = aliasPath;

				// Multilingual web site - add the default culture to path to resolve pages without language identifier
				if (Functions.UseMultilingualSupport())
				{
					aliasPath = "/" + GetCultureCode() + aliasPath;
				}

				if (!aliasPath.StartsWith("/"))
				{
					// This keeps the path rooted when the base alias path setting is missing or
					// has no leading slash.
					aliasPath = "/" + aliasPath;
				}
			}
			else
			{
				// Get the path without culture code
				defaultPath = RemoveCultureFromPath(aliasPath);

				// Multilingual support - store culture code defined in URL
				if (Functions.UseMultilingualSupport() && (newQueryString.IndexOf("lang=") < 0) && (aliasPath.IndexOf('/') >= 0))
				{
					if (newQueryString != "")
					{
						newQueryString += "&";
					}

					// The first segment is the culture, e.g. "/en-us/news" gives lang=en-us. An
					// explicit lang in the request is never overridden.
					newQueryString += "lang=" + aliasPath.Split('/')[1];
				}
			}

			if (newQueryString != "")
			{
				newQueryString += "&";
			}

			newQueryString += "aliaspath=" + defaultPath;

			// Get the page info record
			dr = GetPageInfoDR(aliasPath, connectionString);
			if (dr != null)
			{
				// A page template takes precedence over a menu item URL.
				if (dr["MenuItemPageTemplate"] != System.DBNull.Value && Convert.ToString(dr["MenuItemPageTemplate"]).Trim() != "")
				{
					// Rewrite the URL
					HttpContext.Current.RewritePath("~/" + Convert.ToString(dr["MenuItemPageTemplate"]), HttpContext.Current.Request.PathInfo, newQueryString);
					return;
				}
				else if (dr["MenuItemURL"] != System.DBNull.Value && Convert.ToString(dr["MenuItemURL"]).Trim() != "")
				{
					// Set the redirect URL
					if (Convert.ToString(dr["MenuItemURL"]).ToLower().StartsWith("http://") | Convert.ToString(dr["MenuItemURL"]).ToLower().StartsWith("https://"))
					{
						// Absolute http and https links are redirected to unchanged.
						HttpContext.Current.Response.Redirect(Convert.ToString(dr["MenuItemURL"]));
						return;
					}
					else
					{
						if (Convert.ToString(dr["MenuItemURL"]).StartsWith("~") | Convert.ToString(dr["MenuItemURL"]).StartsWith("/"))
						{
							HttpContext.Current.Response.Redirect(Convert.ToString(dr["MenuItemURL"]));
						}
						else if (Convert.ToString(dr["MenuItemURL"]).StartsWith("."))
						{
							HttpContext.Current.Response.Redirect(Convert.ToString(dr["MenuItemURL"]));
						}
						else
						{
							// Links without a leading "~", "/" or "." are treated as
							// application-relative.
							HttpContext.Current.Response.Redirect("~/" + Convert.ToString(dr["MenuItemURL"]));
						}

					}

					// Rewrite the URL
					HttpContext.Current.RewritePath(Convert.ToString(dr["MenuItemURL"]), HttpContext.Current.Request.PathInfo, newQueryString);
					return;
				}
			}

			// An existing document without usable page info sends the visitor to the site root.
			if (DocExists(aliasPath, connectionString))
			{
				HttpContext.Current.Response.Redirect("~/");
			}
		}

		#endregion


		#region "Helpers"

		/// <summary>
		/// Returns the culture code
		/// </summary>
		protected static string GetCultureCode()
		{
			// Get culture code from query string
			if (HttpContext.Current.Request.Params["lang"] + "" != "")
			{
				// Culture order is: lang request parameter, then session, then the
				// CMSPreferredCulture cookie, then the configured default, and "en-us" only when
				// there is no session.
				return HttpContext.Current.Request.Params["lang"];
			}

			// Get preferred culture
			if (HttpContext.Current.Session == null)
			{
				// Try to get cookie value
				if ((HttpContext.Current.Request.Cookies["CMSPreferredCulture"] != null) && (HttpContext.Current.Request.Cookies["CMSPreferredCulture"].Value != ""))
				{
					return HttpContext.Current.Request.Cookies["CMSPreferredCulture"].Value;
				}

				// Use the default culture
				if (ConfigurationManager.AppSettings["CMSDefaultCultureCode"] + "" != "")
				{
					return ConfigurationManager.AppSettings["CMSDefaultCultureCode"];
				}
				else
				{
					return "en-us";
				}
			}
			else
			{
				// Use session value
				if (HttpContext.Current.Session["CMSPreferredCulture"] == null)
				{
					// Try to get cookie value
					if ((HttpContext.Current.Request.Cookies["CMSPreferredCulture"] != null) && (HttpContext.Current.Request.Cookies["CMSPreferredCulture"].Value != ""))
					{
						// The first resolved value is stored in the session, so later cookie
						// changes are not picked up while the session lasts.
						HttpContext.Current.Session["CMSPreferredCulture"] = HttpContext.Current.Request.Cookies["CMSPreferredCulture"].Value;
					}
					else
					{
						// Use the default culture
						HttpContext.Current.Session["CMSPreferredCulture"] = ConfigurationManager.AppSettings["CMSDefaultCultureCode"];
					}
				}
				return (string)HttpContext.Current.Session["CMSPreferredCulture"];
			}
		}


		/// <summary>
		/// Determines whether the given query path is an excluded path
		/// </summary>
		/// <param name="path">Path to examine</param>
		public static bool IsExcludedPath(string path)
		{
			if ((path == null) | (path == string.Empty))
			{
				// Empty paths, the root and anything under /cmsdesk are always excluded.
				return true;
			}

			path = path.Trim().ToLower();

			// Add the leading slash if needed
			if (!path.StartsWith("/"))
			{
				path = "/" + path;
			}

			if ((path == "/") | (path.StartsWith("/cmsdesk")))
			{
				return true;
			}

			// Prepare the excluded paths array
			if (ExcludedPaths == null)
			{
				// The list is built once and kept in a static field. If the setting is missing or
				// empty, the field stays null and the setting is read again on the next call.
				string excludedList = ";";

				if ((ConfigurationManager.AppSettings["CMSExcludedDirectories"] != null) && (ConfigurationManager.AppSettings["CMSExcludedDirectories"] != ""))
				{
					excludedList = ConfigurationManager.AppSettings["CMSExcludedDirectories"].ToLower();
					// Entries are lowercased and compared as prefixes of the lowercased path, e.g.
					// "/images" also excludes "/imagesold". Empty entries, such as one after a
					// trailing ";", are skipped.
					ExcludedPaths = excludedList.Split(';');
				}
			}

			if (ExcludedPaths != null)
			{
				int i = 0;
				for (i = ExcludedPaths.GetLowerBound(0); i <= ExcludedPaths.GetUpperBound(0); i++)
				{
					if (ExcludedPaths[i] != "")
					{
						if (path.StartsWith(ExcludedPaths[i]))
						{
							return true;
						}
					}
				}
			}

			// Return false
			return false;
		}


		/// <summary>
		/// Returns the page info data row
		/// </summary>
		/// <param name="aliasPath">Document alias path</param>
		/// <param name="connectionString">Connection string</param>
		protected static DataRow GetPageInfoDR(string aliasPath, string connectionString)
		{
			DataRow dr = null;
			DataSet ds = null;
			object[,] parameters = new object[1,3];
			// Get PageInfo from cache
			if ((GetCacheMinutes() > 0) && (HttpContext.Current.Cache["cmspageinfo_" + aliasPath.ToLower()] != null))
			{
				// Cache keys use the lowercased path, so lookups do not depend on case.
				dr = (DataRow)HttpContext.Current.Cache["cmspageinfo_" + aliasPath.ToLower()];
			}

			GeneralConnection mc = null;

			if (dr == null)
			{
				// Get page info
				mc = new GeneralConnection(connectionString);
				parameters[0, 0] = "@AliasPath";
				parameters[0, 1] = aliasPath;
				ds = mc.ExecuteQuery("cms.menuitem.selectmenuitemfromaliaspath", parameters);
				if ((ds == null) || (ds.Tables[0].Rows.Count == 0))
				{
					// Try to resolve the page with the default culture
					if (Functions.UseMultilingualSupport())
					{
						// If nothing is found, retry with the culture segment replaced by the
						// configured default culture, e.g. "/de-de/news" becomes "/en-us/news".
						aliasPath = Functions.RemoveCultureFromAliasPath(aliasPath);
						aliasPath = "/" + ConfigurationManager.AppSettings["CMSDefaultCultureCode"] + aliasPath;

						parameters[0, 0] = "@AliasPath";
						parameters[0, 1] = aliasPath;
						ds = mc.ExecuteQuery("cms.menuitem.selectmenuitemfromaliaspath", parameters);
					}
				}

				if ((ds != null) && (ds.Tables[0].Rows.Count > 0))
				{
					dr = ds.Tables[0].Rows[0];
					// A returned row is kept when its alias path is an ancestor of the requested
					// one, e.g. "/news" for "/news/a". Only that case is cached. A row with an
					// alias path of equal length is returned without caching.
					if (aliasPath.Length > Convert.ToString(dr["AliasPath"]).Length)
					{
						if (aliasPath.ToLower().Trim().StartsWith(Convert.ToString(dr["AliasPath"]).ToLower().Trim() + "/"))
						{
							// Save PageInfo to cache
							if (GetCacheMinutes() > 0)
							{
								HttpContext.Current.Cache.Insert("cmspageinfo_" + aliasPath.ToLower(), dr, null, DateTime.Now.AddMinutes(GetCacheMinutes()), System.Web.Caching.Cache.NoSlidingExpiration);
							}
						}
						else
						{
							dr = null;
						}
					}
				}
			}
			// Return DataRow
			return dr;
		}


		/// <summary>
		/// Returns the new query string
		/// </summary>
		protected static string GetNewQueryString()
		{
			// Keys or values that are empty are dropped, and the rest are joined with "&".
			int i = 0;
			string newQueryString = "";
			int j = 0;

			for (i = 0; i < HttpContext.Current.Request.QueryString.Count; i++)
			{
				if ((HttpContext.Current.Request.QueryString.GetKey(i) + "" != "") && ((HttpContext.Current.Request.QueryString[i] + "") != ""))
				{
					if (j > 0)
					{
						newQueryString += "&";
					}
					newQueryString += HttpUtility.UrlEncode(HttpContext.Current.Request.QueryString.GetKey(i)) + "=" + HttpUtility.UrlEncode(HttpContext.Current.Request.QueryString[i]);
					j++;
				}
			}

			return newQueryString;
		}


		/// <summary>
		/// Returns the default alias path
		/// </summary>
		protected static string GetDefaultAliasPath()
		{
			if ((ConfigurationManager.AppSettings["CMSDefaultAliasPath"] != null) && (ConfigurationManager.AppSettings["CMSDefaultAliasPath"] != ""))
			{
				return ConfigurationManager.AppSettings["CMSDefaultAliasPath"].Trim();
			}
			else
			{
				return "";
			}
		}


		/// <summary>
		/// Returns the alias path from the URL path
		/// </summary>
		/// <param name="urlPath">URL path</param>
		/// <param name="connectionString">SQL connection string</param>
		protected static string GetAliasPathByUrlPath(string urlPath, string connectionString)
		{
			string aliasPath = null;
			object innerAliasPath = null;

			GeneralConnection mc = null;

			// A cached empty string means the path has no custom URL, so the query is skipped
			// until the entry expires.
			if (GetCacheMinutes() > 0)
			{
				// Try to get cached info
				innerAliasPath = HttpContext.Current.Cache["customurl_" + urlPath.ToLower()];
			}

			if (innerAliasPath == null)
			{
				mc = new GeneralConnection(connectionString);

				object[,] parameters = new object[1, 3];

				// Get the AliasPath
				parameters[0, 0] = "@UrlPath";
				parameters[0, 1] = urlPath;
				DataSet ds = mc.ExecuteQuery("cms.tree.selectaliaspathbyurlpath", parameters);

				// Get the alias path
				if (ds.Tables[0].Rows.Count > 0)
				{
					aliasPath = Convert.ToString(ds.Tables[0].Rows[0]["AliasPath"]);
				}
				else
				{
					aliasPath = "";
				}

				if (GetCacheMinutes() > 0)
				{
					// Save the page info
					HttpContext.Current.Cache.Insert("customurl_" + urlPath.ToLower(), aliasPath, null, DateTime.Now.AddMinutes(GetCacheMinutes()), System.Web.Caching.Cache.NoSlidingExpiration);
				}
			}
			else
			{
				aliasPath = Convert.ToString(innerAliasPath);
			}

			return aliasPath;
		}


		/// <summary>
		/// Cache minutes
		/// </summary>
		protected static int GetCacheMinutes()
		{
			if (ConfigurationManager.AppSettings["CMSCachePageInfoMinutes"] != null)
			{
				// A non-numeric value makes int.Parse throw. Zero or a negative value disables
				// every cache in this class.
				return int.Parse(ConfigurationManager.AppSettings["CMSCachePageInfoMinutes"]);
			}
			else
			{
				return 0;
			}
		}


		/// <summary>
		/// Gets the query path
		/// </summary>
		protected static string GetQueryPath()
		{
			string queryPath = null;

			// Remove the application path, e.g. "/site/news/a.aspx" under "/site" gives
			// "/news/a.aspx".
			queryPath = Strings.Right(HttpContext.Current.Request.Path, HttpContext.Current.Request.Path.Length - Strings.Len(HttpContext.Current.Request.ApplicationPath));

			// Skip extensions in url
			if ((ConfigurationManager.AppSettings["CMSFriendlyURLStyle"] != null) && (ConfigurationManager.AppSettings["CMSFriendlyURLStyle"].Trim().ToLower() != ""))
			{
				// In extension style the path ends before the last dot, e.g. "/news/a.aspx" gives
				// "/news/a". With no dot, or a dot only at position 0, the path becomes "/".
				if (queryPath.LastIndexOf(".") <= 0)
				{
					queryPath = "/";
				}
				else
				{
					queryPath = queryPath.Substring(0, queryPath.LastIndexOf("."));
				}
			}
			else
			{
				// Without an extension style the path ends before the last slash, e.g. "/news/a/"
				// gives "/news/a". Single-segment paths such as "/news" become "/".
				if (queryPath.LastIndexOf("/") <= 0)
				{
					queryPath = "/";
				}
				else
				{
					queryPath = queryPath.Substring(0, queryPath.LastIndexOf("/"));
				}
			}

			// Check if the path is empty
			if (queryPath == "")
			{
				queryPath = "/";
			}

			// Add the leading slash if needed
			if (!queryPath.StartsWith("/"))
			{
				queryPath = "/" + queryPath;
			}

			return queryPath;
		}



		/// <summary>
		/// Removes the culture code from the given path
		/// </summary>
		/// <param name="path">Path to process</param>
		private static string RemoveCultureFromPath(string path)
		{
			if ((path == null) || (path == ""))
			{
				return "";
			}
			else
			{
				if ((ConfigurationManager.AppSettings["CMSUseMultilingualSupport"] + "").ToLower() == "true")
				{
					// Drop the first segment, e.g. "/en-us/news": "en-us" has length 5, and
					// Substring(6) gives "/news".
					return path.Substring(path.Split('/')[1].Length + 1);
				}

				return path;
			}
		}


		/// <summary>
		/// Checks if document exists for a specified aliasPath (to check whether the page was deleted)
		/// </summary>
		/// <param name="aliasPath">Alias path of a page to check</param>
		/// <param name="connectionString">Database connection string</param>
		public static bool DocExists(string aliasPath, string connectionString)
		{
			TreeProvider tree = null;
			GeneralConnection mc = null;
			bool exists = false;
			bool sessionLoaded = false;
			if ((GetCacheMinutes() > 0) && (HttpContext.Current.Cache["cmsdocexists_" + aliasPath.ToLower()] != null))
			{
				// The cached flag is used only when caching is on. Otherwise the tree is queried
				// on every call.
				exists = (bool)HttpContext.Current.Cache["cmsdocexists_" + aliasPath.ToLower()];
				sessionLoaded = true;
			}

			if (!sessionLoaded)
			{
				mc = new GeneralConnection(connectionString);
				tree = new TreeProvider();
				tree.Connection = mc;
				exists = (tree.SelectSingleNode(aliasPath, TreePathTypeEnum.AliasPath) != null);
				if (GetCacheMinutes() > 0)
				{
					HttpContext.Current.Cache.Insert("cmsdocexists_" + aliasPath.ToLower(), exists, null, DateTime.Now.AddMinutes(GetCacheMinutes()), System.Web.Caching.Cache.NoSlidingExpiration);
				}
			}

			return exists;
		}

		#endregion
	}
}
