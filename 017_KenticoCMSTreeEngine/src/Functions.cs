/*
 * Static helpers for a web-hosted content tree, called per request. They read application settings
 * (connection string, folders, cultures, URL style, base alias path) and build a fresh
 * TreeProvider bound to the current user's ID. They map alias paths to disk folders and public
 * URLs, and keep friendly-URL folders and attachment files on disk in step when nodes are moved,
 * copied or deleted. Shared state is kept in the ASP.NET session under "CMSUserID",
 * "CMSUserPreferredUICulture" and "CMSPreferredCulture", and in the thread cultures. When
 * multilingual support is on, the first alias segment is treated as a culture code and stripped
 * before disk or URL mapping. Nearly every method needs HttpContext.Current.
 */
using System;
using System.Data;
using System.IO;
using System.Configuration;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Text;
using System.Threading;
using System.Web;
using System.Web.Security;
using System.Xml;
using VB = Microsoft.VisualBasic;
using DirectoryHelper = Kentico.DirectoryUtilities.DirectoryHelper;
using EventLogProvider = Kentico.CMS.EventLog.EventLogProvider;
using GeneralConnection = Kentico.CMS.DataEngine.GeneralConnection;
using LicenseManager = Kentico.LicenseProvider.LicenseManager;
using MetadataProvider = Kentico.CMS.MetadataEngine.MetadataProvider;

namespace Kentico.CMS.TreeEngine
{
    public class Functions
    {
        static Functions()
        {
        }
        /// <summary>
        /// Returns null when the key is missing. Every TreeProvider and GeneralConnection built
        /// here takes its connection string from this.
        /// </summary>
        public static string GetConnectionString()
        {
            return ConfigurationManager.AppSettings["CMSConnectionString"];
        }
        /// <summary>
        /// A new provider is built on every call and nothing is cached. Because UserID comes from
        /// GetUserID, the first call in a session with an authenticated user can query the user
        /// table through SetCurrentUserID.
        /// </summary>
        public static TreeProvider GetTreeProvider()
        {
            TreeProvider functionReturnValue = new TreeProvider();
            functionReturnValue.Connection.ConnectionString = GetConnectionString();
            functionReturnValue.CombineWithDefaultCulture = false;
            functionReturnValue.UserID = GetUserID();
            return functionReturnValue;
        }
        /// <summary>
        /// Returns 0 whenever there is no context, no session state or no user, so code running
        /// outside a session-enabled request is treated as anonymous.
        /// </summary>
        public static int GetUserID()
        {
            if (HttpContext.Current == null || HttpContext.Current.Session == null || HttpContext.Current.User == null)
            {
                return 0;
            }
            // ASP.NET auth support
            if ((HttpContext.Current.Session["CMSUserID"] == null) && (HttpContext.Current.User.Identity.IsAuthenticated))
            {
                SetCurrentUserID(HttpContext.Current.User.Identity.Name);
            }
            // Still empty here if SetCurrentUserID found no matching user, and that case also
            // yields 0.
            if (HttpContext.Current.Session["CMSUserID"] == null)
            {
                return 0;
            }
            else
            {
                // The session holds the raw value copied from the data row, so it is converted
                // back to an int on each read.
                return System.Convert.ToInt32(HttpContext.Current.Session["CMSUserID"]);
            }
        }
        public static string GetFilesPath()
        {
            return HttpContext.Current.Server.MapPath(ConfigurationManager.AppSettings["CMSFilesFolder"]);
        }
        public static string GetMetadataPath()
        {
            return HttpContext.Current.Server.MapPath(ConfigurationManager.AppSettings["CMSMetadataFolder"]);
        }
        /// <summary>
        /// Each of these three checks builds its own provider and security provider, so repeated
        /// checks repeat the setup.
        /// </summary>
        public static bool IsAuthorizedPerResource(string resourceName, string permissionName)
        {
            TreeSecurityProvider tsp = new TreeSecurityProvider(GetTreeProvider());
            return tsp.IsAuthorizedPerResource(resourceName, permissionName);
        }
        public static bool IsAuthorizedPerNode(string path, TreePathTypeEnum pathType, NodePermissionsEnum permission)
        {
            TreeSecurityProvider tsp = new TreeSecurityProvider(GetTreeProvider());
            return tsp.IsAuthorizedPerNode(path, pathType, permission);
        }
        public static bool IsAuthorizedPerClass(string className, string permissionName)
        {
            TreeSecurityProvider tsp = new TreeSecurityProvider(GetTreeProvider());
            return tsp.IsAuthorizedPerClass(className, permissionName);
        }
        /// <summary>
        /// Looks up the user by name, stores the ID in the session, then refreshes the culture
        /// session values for that user. Appending "" turns null into "", so both null and empty
        /// names return without doing anything.
        /// </summary>
        public static void SetCurrentUserID(string userName)
        {
            if ((userName + "") == "")
            {
                return;
            }
            GeneralConnection gq = new GeneralConnection(GetConnectionString());
            object[,] p = null;
            DataSet ds = null;
            // One parameter row is filled with a name and a value; the third column is left null.
            p = new object[1, 3];
            p[0, 0] = "@UserName";
            p[0, 1] = userName;
            ds = gq.ExecuteQuery("CMS.User.selectbyusername", p);
            // Only the first matching row is used. When nothing matches, the session is left
            // untouched and the culture refresh below is skipped.
            if (ds.Tables[0].Rows.Count > 0)
            {
                HttpContext.Current.Session["CMSUserID"] = ds.Tables[0].Rows[0]["UserID"];
            }
            else
            {
                return;
            }
            // The cached UI culture is cleared so that GetPreferredUICulture re-reads it from the
            // user record. GetUserID now finds CMSUserID set, so these calls do not come back
            // here.
            HttpContext.Current.Session.Remove("CMSUserPreferredUICulture");
            GetPreferredUICulture();
            // This only fills the content culture if the session has none yet; an existing value
            // is kept.
            GetPreferredContentCultureCode();
        }
        public static void RedirectToAccessDenied(string resourceName, string permissionName)
        {
            System.Web.HttpRequest request = HttpContext.Current.Request;
            string appPath = request.ApplicationPath;
            // Trimming the slash avoids a double slash. For a root application "/" the target
            // becomes "/cmsdesk/accessdenied.aspx?...", and for "/app" it becomes
            // "/app/cmsdesk/...".
            if (appPath.EndsWith("/"))
            {
                appPath = appPath.Substring(0, appPath.Length - 1);
            }
            // Response.Redirect with a single argument ends the response, so code after a call to
            // this method does not run in that request.
            HttpContext.Current.Response.Redirect(appPath + "/cmsdesk/accessdenied.aspx?" + "resource=" + resourceName + "&" + "permission=" + permissionName);
        }
        public static void EnsureDiskPath(string path, string startingPath)
        {
            DirectoryHelper.EnsureDiskPath(path, startingPath);
        }
        /// <summary>
        /// An empty old path skips the move branch, so only the new folder and its placeholder file
        /// are created.
        /// </summary>
        public static void EnsureFriendlyURL(string newAliasPath)
        {
            EnsureFriendlyURL(newAliasPath, "");
        }
        /// <summary>
        /// Creates or moves the disk folder that backs a node's friendly URL, moves the node's
        /// attachment folder, and optionally writes a placeholder default.aspx. Nodes whose class
        /// setting does not enable friendly URLs are skipped entirely.
        /// </summary>
        public static void EnsureFriendlyURL(string newAliasPath, string oldAliasPath)
        {
            // The untouched, culture-prefixed copies are kept because GetFileFolderPath strips the
            // culture itself and the recursive call below needs the original path.
            string tmpAliasPath = newAliasPath;
            string tmpOldAliasPath = oldAliasPath;
            if (oldAliasPath == null)
            {
                oldAliasPath = "";
            }
            if (!IsUsingFriendlyURLs(newAliasPath))
            {
                return;
            }
            bool multilingualSupport = UseMultilingualSupport();
            // Example: "/en-us/news/a" splits into "", "en-us", "news", "a" (4 parts > 2), so the
            // culture is removed and "/news/a" is used. "/en-us" splits into 2 parts and is left
            // as it is. The non-short-circuit & evaluates the split even when multilingual support
            // is off.
            if (multilingualSupport & VB.Strings.Split(newAliasPath, "/", -1, VB.CompareMethod.Binary).Length > 2)
            {
                newAliasPath = RemoveCultureFromAliasPath(newAliasPath);
                if (String.Compare(oldAliasPath, "", true) != 0)
                {
                    if (VB.Strings.Split(oldAliasPath, "/", -1, VB.CompareMethod.Binary).Length > 2)
                    {
                        oldAliasPath = RemoveCultureFromAliasPath(oldAliasPath);
                    }
                }
            }
            string oldDiskPath = null;
            string newDiskPath = null;
            if (String.Compare(oldAliasPath, "", true) != 0)
            {
                // Friendly-URL folders are mapped under the web application path, for example
                // "/news/a" becomes the folder news\a below it.
                oldDiskPath = HttpContext.Current.Server.MapPath(AddWebApplicationPath(oldAliasPath));
                newDiskPath = HttpContext.Current.Server.MapPath(AddWebApplicationPath(newAliasPath));
                // Move directory content...
                if (Directory.Exists(oldDiskPath))
                {
                    // The target folder is created first, rooted at the application folder.
                    EnsureDiskPath(newDiskPath, HttpContext.Current.Server.MapPath(GetWebApplicationVirtualPath()));
                    // Move to new node if path is different
                    if (oldDiskPath != newDiskPath)
                    {
                        // If the move throws, the content is copied instead, and in that case the
                        // old folder stays on disk.
                        try
                        {
                            DirectoryHelper.MoveDirectory(oldDiskPath, newDiskPath);
                        }
                        catch (Exception)
                        {
                            DirectoryHelper.CopyDirectory(oldDiskPath, newDiskPath);
                        }
                    }
                }
                else
                {
                    EnsureFriendlyURL(tmpAliasPath);
                }
                // Move files folder content...
                if (Directory.Exists(GetFileFolderPath(tmpOldAliasPath + "/NOTHING")))
                {
                    EnsureDiskPath(GetFileFolderPath(tmpAliasPath + "/NOTHING"), HttpContext.Current.Server.MapPath(GetWebApplicationVirtualPath()));
                    // The comparison uses the culture-stripped paths, while the folders being
                    // moved are computed from the original ones.
                    if (oldAliasPath != newAliasPath)
                    {
                        try
                        {
                            DirectoryHelper.MoveDirectory(GetFileFolderPath(tmpOldAliasPath + "/NOTHING"), GetFileFolderPath(tmpAliasPath + "/NOTHING"));
                        }
                        catch (Exception)
                        {
                            DirectoryHelper.CopyDirectory(GetFileFolderPath(tmpOldAliasPath + "/NOTHING"), GetFileFolderPath(tmpAliasPath + "/NOTHING"));
                        }
                    }
                }
            }
            // The placeholder is written only when it does not exist yet, so repeated calls
            // (including the recursive one above) do not overwrite it. Any exception here is
            // swallowed, so a disk failure does not reach the caller.
            if (GenerateFriendlyUrlFiles())
            {
                try
                {
                    newDiskPath = HttpContext.Current.Server.MapPath(AddWebApplicationPath(newAliasPath + "/default.aspx"));
                    EnsureDiskPath(newDiskPath, HttpContext.Current.Server.MapPath(GetWebApplicationVirtualPath()));
                    if (!File.Exists(newDiskPath))
                    {
                        System.IO.StreamWriter tmpStream = File.CreateText(newDiskPath);
                        tmpStream.WriteLine("This is an empty ASPX file. It's used by the URL rewriting engine. Please do not remove it.", null);
                        tmpStream.Flush();
                        tmpStream.Close();
                    }
                }
                catch { }
            }
        }
        /// <summary>
        /// Removes the friendly-URL folder and the attachment folder for a node. Errors from either
        /// delete are swallowed.
        /// </summary>
        public static void DeleteFriendlyURL(string aliasPath)
        {
            bool multilingualSupport = UseMultilingualSupport();
            if (multilingualSupport & VB.Strings.Split(aliasPath, "/", -1, VB.CompareMethod.Binary).Length > 2)
            {
                // The disk folder is shared by all cultures of a path, so it is removed only when
                // the default-culture node goes. Example: with default "en-us", deleting
                // "/de-de/news" returns here and "/en-us/news" proceeds. The comparison is trimmed
                // and case-insensitive.
                if (VB.Strings.Trim(VB.Strings.LCase(VB.Strings.Split(aliasPath, "/", -1, VB.CompareMethod.Binary)[1] + "")) != VB.Strings.Trim(VB.Strings.LCase(ConfigurationManager.AppSettings["CMSDefaultCultureCode"] + "")))
                {
                    return;
                }
                aliasPath = RemoveCultureFromAliasPath(aliasPath);
            }
            string diskPath = HttpContext.Current.Server.MapPath(AddWebApplicationPath(aliasPath));
            if (Directory.Exists(diskPath))
            {
                try
                {
                    Directory.Delete(diskPath, true);
                }
                catch
                {
                }
            }
            // Delete associated files folder as well...
            if (Directory.Exists(GetAttachmentBaseDiskPath() + VB.Strings.Replace(aliasPath, "/", "\\", 1, -1, VB.CompareMethod.Binary)))
            {
                try
                {
                    Directory.Delete(GetAttachmentBaseDiskPath() + VB.Strings.Replace(aliasPath, "/", "\\", 1, -1, VB.CompareMethod.Binary), true);
                }
                catch
                {
                }
            }
        }
        /// <summary>
        /// Copies a node's friendly-URL folder and attachment folder to a new alias path. This only
        /// happens when placeholder generation is enabled and the source class supports friendly
        /// URLs.
        /// </summary>
        public static void CopyFriendlyURL(string sourceAliasPath, string targetAliasPath)
        {
            if (GenerateFriendlyUrlFiles())
            {
                // Both paths must start with the base alias path and be longer than it, so the
                // base node itself is never copied. A missing setting makes the base "", which any
                // non-empty path passes.
                if (sourceAliasPath.StartsWith(GetCMSWebSiteBaseAliasPath()) & sourceAliasPath.Length > GetCMSWebSiteBaseAliasPath().Length & targetAliasPath.StartsWith(GetCMSWebSiteBaseAliasPath()) & targetAliasPath.Length > GetCMSWebSiteBaseAliasPath().Length)
                {
                    if (IsUsingFriendlyURLs(sourceAliasPath))
                    {
                        string tmpSourceAliasPath = null;
                        string tmpTargetAliasPath = null;
                        bool multilingualSupport = UseMultilingualSupport();
                        // The culture is stripped only when both paths carry a culture segment;
                        // otherwise both are used exactly as given.
                        if (multilingualSupport & VB.Strings.Split(sourceAliasPath, "/", -1, VB.CompareMethod.Binary).Length > 2 & VB.Strings.Split(targetAliasPath, "/", -1, VB.CompareMethod.Binary).Length > 2)
                        {
                            tmpSourceAliasPath = RemoveCultureFromAliasPath(sourceAliasPath);
                            tmpTargetAliasPath = RemoveCultureFromAliasPath(targetAliasPath);
                        }
                        else
                        {
                            tmpSourceAliasPath = sourceAliasPath;
                            tmpTargetAliasPath = targetAliasPath;
                        }
                        string sourceDiskPath = HttpContext.Current.Server.MapPath(AddWebApplicationPath(tmpSourceAliasPath));
                        string targetDiskPath = HttpContext.Current.Server.MapPath(AddWebApplicationPath(tmpTargetAliasPath));
                        if (Directory.Exists(sourceDiskPath))
                        {
                            // Failures while creating the target or copying are swallowed, so the
                            // attachment copy below still runs.
                            try
                            {
                                EnsureDiskPath(targetDiskPath, HttpContext.Current.Server.MapPath(GetWebApplicationVirtualPath()));
                                CopyFolder(sourceDiskPath, targetDiskPath);
                            }
                            catch (Exception)
                            {
                            }
                        }
                        // Copy files folder contents...
                        if (Directory.Exists(GetFileFolderPath(sourceAliasPath + "/NOTHING")))
                        {
                            // The target's parent attachment folder is ensured under the
                            // attachment base first; the copy then targets the node's own folder
                            // via the "/NOTHING" suffix.
                            EnsureDiskPath(GetFileFolderPath(targetAliasPath) + "\\nothing.txt", GetAttachmentBaseDiskPath());
                            CopyFolder(GetFileFolderPath(sourceAliasPath + "/NOTHING"), GetFileFolderPath(targetAliasPath + "/NOTHING"));
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Copies the single file stored for a "cms.file" node from the folder of the source path
        /// to the folder of the target path. Any other class is ignored. An existing target file is
        /// overwritten.
        /// </summary>
        public static void CopyAttachment(string sourceAliasPath, string targetAliasPath)
        {
            TreeProvider tree = GetTreeProvider();
            TreeNode source = tree.SelectSingleNode(sourceAliasPath, TreePathTypeEnum.AliasPath);
            if (source.ClassName.ToLower() != "cms.file")
            {
                return;
            }

            string fileName = System.Convert.ToString(source.GetValue("FileName"));

            // GetFileFolderPath returns the folder that holds the node, not a folder named after
            // it. For example, "/files/docs/report" maps to the files root plus "\docs".
            string sourceFolder = GetFileFolderPath(sourceAliasPath);
            string targetFolder = GetFileFolderPath(targetAliasPath);

            if (!sourceFolder.EndsWith("\\"))
            {
                sourceFolder += "\\";
            }
            if (!targetFolder.EndsWith("\\"))
            {
                targetFolder += "\\";
            }

            // The target folder is created under the attachment base before the copy, because
            // File.Copy does not create folders.
            EnsureDiskPath(targetFolder, GetAttachmentBaseDiskPath());
            File.Copy(sourceFolder + fileName, targetFolder + fileName, true);
        }
        /// <summary>
        /// Moves a "cms.file" node's stored file between the folders of two alias paths. The node,
        /// and with it the file name, is looked up at the new path, so the tree node must already
        /// be at newAliasPath when this is called.
        /// </summary>
        public static void MoveAttachment(string oldAliasPath, string newAliasPath)
        {
            TreeProvider tree = GetTreeProvider();
            TreeNode source = tree.SelectSingleNode(newAliasPath, TreePathTypeEnum.AliasPath);
            if (source.ClassName.ToLower() != "cms.file")
            {
                return;
            }

            string fileName = System.Convert.ToString(source.GetValue("FileName"));

            string sourceFolder = GetFileFolderPath(oldAliasPath);
            string targetFolder = GetFileFolderPath(newAliasPath);

            if (!sourceFolder.EndsWith("\\"))
            {
                sourceFolder += "\\";
            }
            if (!targetFolder.EndsWith("\\"))
            {
                targetFolder += "\\";
            }

            EnsureDiskPath(targetFolder, GetAttachmentBaseDiskPath());
            // File.Move throws if the target file already exists or the source is missing, and
            // nothing here catches it.
            File.Move(sourceFolder + fileName, targetFolder + fileName);
        }
        /// <summary>
        /// Returns the setting exactly as written when it is non-empty, and "~/." otherwise, so the
        /// result is never empty.
        /// </summary>
        public static string GetWebApplicationVirtualPath()
        {
            // If custom web application path defined, use it, otherwise return the base application path ("~/.")
            if (ConfigurationManager.AppSettings["CMSWebApplicationVirtualPath"] != null && (ConfigurationManager.AppSettings["CMSWebApplicationVirtualPath"] + "") != "")
            {
                string functionReturnValue = ConfigurationManager.AppSettings["CMSWebApplicationVirtualPath"];
                return functionReturnValue;
            }
            else
            {
                return "~/.";
            }
        }
        /// <summary>
        /// Examples: "news" first becomes "/news". With the default "~/.", nothing is trimmed and
        /// the result is "~/./news". With the setting "~/", it becomes "~" + "/news". With "/",
        /// trimming leaves "", so "/news" is returned as it is.
        /// </summary>
        public static string AddWebApplicationPath(string path)
        {
            if (!path.StartsWith("/"))
            {
                path = "/" + path;
            }
            string appPath = GetWebApplicationVirtualPath().TrimEnd(new char[] { '/' });
            if ((appPath + "") == "")
            {
                return path;
            }
            return appPath + path;
        }
        /// <summary>
        /// Appending "" turns a missing setting into "", so callers never get null.
        /// </summary>
        public static string GetCMSWebSiteBaseAliasPath()
        {
            return (ConfigurationManager.AppSettings["CMSWebSiteBaseAliasPath"] + "");
        }
        private static void CopyFolder(string sourceFolder, string targetFolder)
        {
            DirectoryHelper.CopyDirectory(sourceFolder, targetFolder);
        }
        /// <summary>
        /// Returns false for a path that resolves to no node. The class setting must be exactly the
        /// string "true"; the comparison is case-sensitive.
        /// </summary>
        public static bool IsUsingFriendlyURLs(string aliasPath)
        {
            TreeProvider tree = GetTreeProvider();
            TreeNode node = tree.SelectSingleNode(aliasPath, TreePathTypeEnum.AliasPath);
            if (node == null)
            {
                return false;
            }
            if (MetadataProvider.GetSettingsValue(node.ClassName, "SupportFriendlyURLs") == "true")
            {
                return true;
            }
            return false;
        }
        public static bool UseMultilingualSupport()
        {
            // The setting is trimmed and lower-cased, so " True " also enables multilingual
            // handling; a missing setting disables it.
            if (VB.Strings.Trim(VB.Strings.LCase(ConfigurationManager.AppSettings["CMSUseMultilingualSupport"] + "")) == "true")
            {
                return true;
            }
            return false;
        }
        /// <summary>
        /// Strips the first path segment when multilingual support is on. Example: "/en-us/news"
        /// splits into "", "en-us", "news"; the segment has 5 characters, so Substring(6) returns
        /// "/news". "/en-us" gives "" and "/" gives "".
        /// </summary>
        public static string RemoveCultureFromAliasPath(string aliasPath)
        {
            if (aliasPath == null || (aliasPath + "") == "")
            {
                return "";
            }
            if (UseMultilingualSupport())
            {
                return aliasPath.Substring((aliasPath.Split('/')[1]).Length + 1);
            }
            else
            {
                return aliasPath;
            }
        }
        /// <summary>
        /// Returns the alias path of the node at an ID path, re-prefixed with the required culture
        /// when the first-level node is a culture node. The root ID path "/" splits into two empty
        /// parts and returns "/" directly.
        /// </summary>
        public static string GetMultilingualAliasPath(string idpath, string requiredCulture)
        {
            TreeNode node = null;
            TreeProvider tree = GetTreeProvider();
            TreeNode languageNode = null;
            if ((idpath.Split('/')[1] + "") == "")
            {
                return "/";
            }
            node = tree.SelectSingleNode(idpath, TreePathTypeEnum.IDPath);
            // The first-level node is found through the first ID segment; for example "/12/34/56"
            // looks up "/12".
            languageNode = tree.SelectSingleNode("/" + idpath.Split('/')[1], TreePathTypeEnum.IDPath);
            // If it's a language node...
            if (languageNode.ClassName.ToLower() == "cms.culture")
            {
                // Example: alias "/en-us/news" with required "de-de" gives "/de-de/news". The node
                // at that path is not checked for existence here.
                return "/" + requiredCulture + RemoveCultureFromAliasPath(System.Convert.ToString(node.GetValue("AliasPath")));
            }
            // If it's not...
            return System.Convert.ToString(node.GetValue("AliasPath"));
        }
        public static string GetDefaultCulture()
        {
            return ConfigurationManager.AppSettings["CMSDefaultCultureCode"] + "";
        }
        /// <summary>
        /// Decides the culture for the current user, caches it in the session and applies it to
        /// both thread cultures for the rest of the request.
        /// </summary>
        public static System.Globalization.CultureInfo GetPreferredUICulture()
        {
            // Anonymous users get their session value overwritten on every call: the default
            // culture if one is set, otherwise the thread's current culture. The cached value
            // therefore only persists for logged-in users.
            if (GetUserID() == 0)
            {
                if ((GetDefaultCulture() + "") == "")
                {
                    HttpContext.Current.Session["CMSUserPreferredUICulture"] = Thread.CurrentThread.CurrentCulture;
                }
                else
                {
                    HttpContext.Current.Session["CMSUserPreferredUICulture"] = new System.Globalization.CultureInfo(GetDefaultCulture());
                }
            }
            // For a logged-in user, the user record is read once per session, or again after
            // SetCurrentUserID clears the key.
            if (HttpContext.Current.Session["CMSUserPreferredUICulture"] == null)
            {
                Kentico.CMS.DataEngine.DataClass userDr = default(Kentico.CMS.DataEngine.DataClass);
                TreeProvider tp = GetTreeProvider();
                userDr = new Kentico.CMS.DataEngine.DataClass("cms.user", GetUserID(), tp.Connection);

                // If preferred user culture is setup, use it, otherwise use the culture of the Thread.
                if (VB.Strings.Trim(System.Convert.ToString(userDr.GetValue("PreferredUICultureCode")) + "") != "")
                {
                    // An unknown culture name in the user record makes the CultureInfo constructor
                    // throw.
                    HttpContext.Current.Session["CMSUserPreferredUICulture"] = new System.Globalization.CultureInfo(VB.Strings.Trim(System.Convert.ToString(userDr.GetValue("PreferredUICultureCode")) + ""));
                }
                else
                {
                    HttpContext.Current.Session["CMSUserPreferredUICulture"] = Thread.CurrentThread.CurrentCulture;
                }

            }
            // Set the culture info...
            Thread.CurrentThread.CurrentCulture = (System.Globalization.CultureInfo)HttpContext.Current.Session["CMSUserPreferredUICulture"];
            // Both the formatting culture and the UI culture are set from the same session value,
            // so the calls above also change the current thread as a side effect.
            Thread.CurrentThread.CurrentUICulture = (System.Globalization.CultureInfo)HttpContext.Current.Session["CMSUserPreferredUICulture"];

            return (System.Globalization.CultureInfo)HttpContext.Current.Session["CMSUserPreferredUICulture"];
        }
        /// <summary>
        /// Returns null for anonymous users. Logged-in users get a value cached in the session and
        /// echoed to a "CMSPreferredCulture" cookie.
        /// </summary>
        public static string GetPreferredContentCultureCode()
        {
            if (GetUserID() == 0)
            {
                return null;
            }

            if (HttpContext.Current.Session["CMSPreferredCulture"] == null)
            {
                // Initialize the preferred culture to the default one
                HttpContext.Current.Session["CMSPreferredCulture"] = ConfigurationManager.AppSettings["CMSDefaultCultureCode"] + "";
                // The default culture is stored first, so a user without a preferred content
                // culture still ends up with a non-null value.
                HttpContext.Current.Response.Cookies.Add(new System.Web.HttpCookie("CMSPreferredCulture", ConfigurationManager.AppSettings["CMSDefaultCultureCode"] + ""));

                Kentico.CMS.DataEngine.DataClass userDr = default(Kentico.CMS.DataEngine.DataClass);
                TreeProvider tp = GetTreeProvider();
                userDr = new Kentico.CMS.DataEngine.DataClass("cms.user", GetUserID(), tp.Connection);

                // If preferred content culture is setup for the user, use it
                if (VB.Strings.Trim(System.Convert.ToString(userDr.GetValue("PreferredContentCultureCode")) + "") != "")
                {
                    HttpContext.Current.Session["CMSPreferredCulture"] = VB.Strings.Trim(System.Convert.ToString(userDr.GetValue("PreferredContentCultureCode")) + "");
                    // A second cookie with the same name is added carrying the user's choice,
                    // after the default one.
                    HttpContext.Current.Response.Cookies.Add(new System.Web.HttpCookie("CMSPreferredCulture", VB.Strings.Trim(System.Convert.ToString(userDr.GetValue("PreferredContentCultureCode")) + "")));
                }
            }

            return System.Convert.ToString(HttpContext.Current.Session["CMSPreferredCulture"]);
        }
        /// <summary>
        /// Returns the ID path (for example "/12/45") of the current user's starting node. "/" is
        /// returned when there is no user record or the starting alias is blank.
        /// </summary>
        public static string GetUsersStartingPath()
        {
            string startingPath = "/";
            TreeProvider tree = null;
            Kentico.CMS.DataEngine.DataClass userDr = default(Kentico.CMS.DataEngine.DataClass);
            TreeNode node = null;
            tree = GetTreeProvider();

            // Get the data of the current user
            userDr = new Kentico.CMS.DataEngine.DataClass("cms.user", GetUserID(), tree.Connection);
            if (userDr.IsEmpty())
            {
                return "/";
            }

            // Get users starting path
            if (VB.Strings.Trim(System.Convert.ToString(userDr.GetValue("StartingAliasPath")) + "") != "")
            {
                node = tree.SelectSingleNode(VB.Strings.Trim(System.Convert.ToString(userDr.GetValue("StartingAliasPath")) + ""), TreePathTypeEnum.AliasPath);
                if (node != null)
                {
                    startingPath = System.Convert.ToString(node.GetValue("idpath"));
                }
                else
                {
                    // A configured starting alias that no longer resolves to a node is treated as
                    // an error rather than falling back to "/".
                    throw new ApplicationException("Invalid starting path.");
                }
            }
            return startingPath;
        }
        /// <summary>
        /// Same lookup as GetUsersStartingPath, but it returns the alias path itself, does not
        /// check that the node exists and never throws for it. Blank values fall back to "/".
        /// </summary>
        public static string GetUsersStartingAliasPath()
        {
            string startingPath = "";
            TreeProvider tree = null;
            Kentico.CMS.DataEngine.DataClass userDr = default(Kentico.CMS.DataEngine.DataClass);
            tree = GetTreeProvider();

            // Get the data of the current user
            userDr = new Kentico.CMS.DataEngine.DataClass("cms.user", GetUserID(), tree.Connection);
            if (!userDr.IsEmpty())
            {
                // Get users starting path
                startingPath = VB.Strings.Trim(System.Convert.ToString(userDr.GetValue("StartingAliasPath")) + "");
            }
            if (startingPath + "" == "")
            {
                startingPath = "/";
            }
            return startingPath;
        }
        /// <summary>
        /// Resolves a node by ID path and, when multilingual support is on and a culture is given,
        /// swaps in that culture's version by alias path. Example: an ID path resolving to
        /// "/en-us/news" with "de-de" returns the node at "/de-de/news". The result is null if no
        /// node is found at that alias path.
        /// </summary>
        public static TreeNode GetNodeByIDPathAndCulture(string idPath, string cultureCode)
        {
            TreeProvider tree = null;
            TreeNode tmpNode = null;

            string strAliasPath = null;

            tree = GetTreeProvider();
            tmpNode = tree.SelectSingleNode(idPath, TreePathTypeEnum.IDPath);

            if (UseMultilingualSupport() & (cultureCode + "") != "")
            {
                strAliasPath = System.Convert.ToString(tmpNode.GetValue("AliasPath"));

                tmpNode = tree.SelectSingleNode("/" + cultureCode + RemoveCultureFromAliasPath(strAliasPath), TreePathTypeEnum.AliasPath);
            }

            return tmpNode;
        }
        /// <summary>
        /// When the license product code matches, the user is redirected to a notice page and the
        /// response ends there. Otherwise the method returns false, so a caller that gets a result
        /// always gets false.
        /// </summary>
        public static bool RedirectExpressEdition(string featureName)
        {
            // If express redirect user to express version notification page
            if (LicenseManager.GetProductCode() == "CX")
            {
                System.Web.HttpRequest request = HttpContext.Current.Request;
                string appPath = request.ApplicationPath;
                if (appPath.EndsWith("/"))
                {
                    appPath = appPath.Substring(0, appPath.Length - 1);
                }
                HttpContext.Current.Response.Redirect(appPath + "/cmsdesk/editionerror.aspx?feature=" + featureName);
            }

            return false;
        }
        /// <summary>
        /// Looks up the class definition row by ID and returns one raw column value, which can be
        /// DBNull. The DataRow indexer throws if the column does not exist.
        /// </summary>
        public static object GetClassDRValue(int classId, string columnName)
        {
            TreeProvider tree = GetTreeProvider();
            System.Data.DataRow dr = ClassInformationProvider.GetClassRow(classId, tree);
            return dr[columnName];
        }
        /// <summary>
        /// Deletes the stored file of a "cms.file" node and its resized copies. Missing nodes,
        /// other classes and missing files are ignored silently.
        /// </summary>
        public static void DeleteAttachment(string aliasPath)
        {
            TreeProvider tree = GetTreeProvider();
            TreeNode node = null;
            string filePath = null;
            node = tree.SelectSingleNode(aliasPath, TreePathTypeEnum.AliasPath);
            if (node != null)
            {
                if (node.ClassName.ToLower() == "cms.file")
                {
                    filePath = GetFileFolderPath(aliasPath);
                    if (!filePath.EndsWith("\\"))
                    {
                        filePath += "\\";
                    }
                    filePath += System.Convert.ToString(node.GetValue("FileName"));
                    // Resized copies are removed only after the main delete succeeds. An exception
                    // from either step is swallowed.
                    if (File.Exists(filePath))
                    {
                        try
                        {
                            File.Delete(filePath);
                            deleteAllResizedImages(aliasPath, System.Convert.ToString(node.GetValue("FileName")));
                        }
                        catch (Exception)
                        {
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Same as the node-based overload, but the file name is supplied directly, so no tree
        /// lookup is done and the class is not checked.
        /// </summary>
        public static void DeleteAttachment(string aliasPath, string fileName)
        {
            string filePath = null;
            filePath = GetFileFolderPath(aliasPath);
            if (!filePath.EndsWith("\\"))
            {
                filePath += "\\";
            }
            filePath += fileName;
            if (File.Exists(filePath))
            {
                try
                {
                    File.Delete(filePath);
                    deleteAllResizedImages(aliasPath, fileName);
                }
                catch (Exception)
                {
                }
            }
        }
        /// <summary>
        /// Deletes resized variants that sit next to an attachment. Example: for "photo.jpg", the
        /// dot is at index 5, the extension is ".jpg" and the stem is "photo", so
        /// "photo_resize_100.jpg" is deleted while "photo.jpg" is kept. A name without a dot gives
        /// index -1, and Substring(-1) throws.
        /// </summary>
        public static void deleteAllResizedImages(string aliasPath, string filename)
        {
            int positionOfDot = filename.LastIndexOf('.');
            string realExtension = filename.Substring(positionOfDot);
            string realFileName = filename.Substring(0, positionOfDot);
            string attachmentFolderPath = GetFileFolderPath(aliasPath);
            // Directory.GetFiles returns paths that start with the folder path passed in, which is
            // why the comparisons below prefix the folder and a backslash.
            string[] fileNames = Directory.GetFiles(attachmentFolderPath);
            foreach (string tmpFilename in fileNames)
            {
                if (tmpFilename != attachmentFolderPath + "\\" + filename && tmpFilename.StartsWith(attachmentFolderPath + "\\" + realFileName + "_resize_") && tmpFilename.EndsWith(realExtension))
                {
                    File.Delete(tmpFilename);
                }
            }
        }
        /// <summary>
        /// Chooses the physical root for attachment folders. A setting that starts with "/" is
        /// treated as virtual and mapped; any other setting is used as a physical path exactly as
        /// written.
        /// </summary>
        public static string GetAttachmentBaseDiskPath()
        {
            // If configuration key CMSAttachmentsFolder is defined, use it for file path mapping
            if (ConfigurationManager.AppSettings["CMSAttachmentsFolder"] != null && (ConfigurationManager.AppSettings["CMSAttachmentsFolder"] + "" != ""))
            {
                if (ConfigurationManager.AppSettings["CMSAttachmentsFolder"].StartsWith("/"))
                {
                    return HttpContext.Current.Server.MapPath(ConfigurationManager.AppSettings["CMSAttachmentsFolder"]);
                }
                else
                {
                    return ConfigurationManager.AppSettings["CMSAttachmentsFolder"];
                }
            }
            // If web application alias path is defined, use it, otherwise default to base application path
            else if (GetWebApplicationVirtualPath() + "" != "")
            {
                return HttpContext.Current.Server.MapPath(GetWebApplicationVirtualPath());
            }
            else
            {
                return HttpContext.Current.Server.MapPath("~/.");
            }
        }
        /// <summary>
        /// Maps an alias path to the disk folder that holds the node, which is its parent folder.
        /// Paths under "/files" (case-insensitive) go below the files folder, and all others go
        /// below the attachment base. Example with no files setting: "/files/docs/report.pdf"
        /// becomes MapPath("~/files") + "\docs".
        /// </summary>
        public static string GetFileFolderPath(string aliasPath)
        {
            string basePath = "";
            // The culture is removed first, so "/en-us/files/x" is also routed to the files folder
            // when multilingual support is on.
            aliasPath = RemoveCultureFromAliasPath(aliasPath);
            if (aliasPath.ToLower().StartsWith("/files"))
            {
                // If configuration key CMSFilesFolder is defined, use it for file path mapping
                if (ConfigurationManager.AppSettings["CMSFilesFolder"] != null && (ConfigurationManager.AppSettings["CMSFilesFolder"] + "" != ""))
                {
                    basePath = HttpContext.Current.Server.MapPath(ConfigurationManager.AppSettings["CMSFilesFolder"]);
                }
                else
                {
                    basePath = HttpContext.Current.Server.MapPath("~/files");
                }
                aliasPath = aliasPath.Substring("/files".Length);
            }
            else
            {
                basePath = GetAttachmentBaseDiskPath();
            }
            // A trailing backslash is dropped so that the backslash-led relative part does not
            // double it.
            if (basePath.EndsWith("\\"))
            {
                basePath = basePath.Substring(0, basePath.Length - 1);
            }
            string[] aliasItems = aliasPath.Split('/');
            // The last segment is cut off. For "/docs/report.pdf" that leaves "/docs/", and the
            // trailing slash is removed next. A single-segment path such as "/a" leaves "", so the
            // base folder itself is returned.
            aliasPath = aliasPath.Substring(0, aliasPath.Length - (aliasItems[aliasItems.Length - 1]).Length);
            if (aliasPath.EndsWith("/"))
            {
                aliasPath = aliasPath.Substring(0, aliasPath.Length - 1);
            }
            basePath += aliasPath.Replace('/', '\\');
            return basePath;
        }
        /// <summary>
        /// Checks that the process can write to the application root by creating and deleting a
        /// probe file and then a probe folder. It returns "" on success and a localized message
        /// otherwise.
        /// </summary>
        public static string CheckSystemPermissions()
        {
            string functionReturnValue = "";
            try
            {
                // Check disk permissions for root web directory
                string file = HttpContext.Current.Server.MapPath("~/testsystemsettings_" + HttpContext.Current.Session.SessionID + ".txt");
                System.IO.StreamWriter tmpStream = File.CreateText(file);
                tmpStream.WriteLine("Test of permissions.", null);
                tmpStream.Flush();
                tmpStream.Close();
                File.Delete(file);
                file = HttpContext.Current.Server.MapPath("~/testsystemsettings_" + HttpContext.Current.Session.SessionID);
                DirectoryHelper.CreateDirectory(file);
                Directory.Delete(file);
            }
            catch
            {
                // Any failure in the block produces the message with "#ACCOUNT#" replaced by the
                // process's Windows identity name, followed by a space and the root folder path.
                functionReturnValue = functionReturnValue + VB.Strings.Replace(ResMan.GetString("CheckSystemPermissions.ErrorDiskAccess"), "#ACCOUNT#", WindowsIdentity.GetCurrent().Name, 1, -1, VB.CompareMethod.Binary) + " " + HttpContext.Current.Server.MapPath("~/.");
            }
            return functionReturnValue;
        }
        public static bool GenerateFriendlyUrlFiles()
        {
            // Generation is on by default; only a setting that reads "false" after trimming, in
            // any case, turns it off.
            if (ConfigurationManager.AppSettings["CMSGenerateFriendlyUrlFiles"] != null && ConfigurationManager.AppSettings["CMSGenerateFriendlyUrlFiles"].Trim().ToLower() == "false")
            {
                return false;
            }
            else
            {
                return true;
            }
        }
        /// <summary>
        /// Builds an application-relative URL from an alias path by removing the base alias path,
        /// adding the friendly-URL extension and prefixing the web application path. Example with
        /// base "/site", style ".aspx" and the default app path: "/site/news" gives "/news", then
        /// "/news.aspx", then "~/./news.aspx".
        /// </summary>
        public static string GetUrlForAliasPath(string aliasPath)
        {
            string strFullPath = "";

            // Appending "" turns null into "", so a null path ends up as the application root.
            aliasPath = aliasPath + "";

            // The exact base alias path maps to the site root.
            if (aliasPath.ToLower() == ConfigurationManager.AppSettings["CMSWebSiteBaseAliasPath"] + "")
            {
                aliasPath = "";
            }
            else if (aliasPath.StartsWith(ConfigurationManager.AppSettings["CMSWebSiteBaseAliasPath"] + "/"))
            {
                aliasPath = aliasPath.Substring((ConfigurationManager.AppSettings["CMSWebSiteBaseAliasPath"] + "").Length);
            }

            if (ConfigurationManager.AppSettings["CMSFriendlyURLStyle"] != null && (ConfigurationManager.AppSettings["CMSFriendlyURLStyle"].Trim().ToLower() + "") != "")
            {
                // The root and empty paths get no extension, so the site root stays an address
                // with no file extension.
                if (aliasPath == "/" | (aliasPath + "") == "")
                {
                    strFullPath = aliasPath;
                }
                else
                {
                    strFullPath = aliasPath + ConfigurationManager.AppSettings["CMSFriendlyURLStyle"].Trim().ToLower();
                }
            }
            else
            {
                strFullPath = aliasPath;
            }
            strFullPath = AddWebApplicationPath(strFullPath);
            return strFullPath;
        }
        /// <summary>
        /// A missing key returns ""; values that are present are trimmed.
        /// </summary>
        public static string GetConfigValue(string key)
        {
            if (ConfigurationManager.AppSettings[key] == null)
            {
                return "";
            }
            return ConfigurationManager.AppSettings[key].Trim();
        }
        /// <summary>
        /// Writes an event log entry stamped with local server time, the provider's user ID, the
        /// request's identity name and the client address. This requires a request context with a
        /// user.
        /// </summary>
        public static void LogEvent(string eventType, string source, string eventCode, int nodeId, string nodeNamePath, string eventDescription)
        {
            TreeProvider tree = GetTreeProvider();
            EventLogProvider eventLog = new EventLogProvider(tree.Connection);
            eventLog.LogEvent(eventType, DateTime.Now, source, eventCode, tree.UserID, HttpContext.Current.User.Identity.Name, nodeId, nodeNamePath, HttpContext.Current.Request.UserHostAddress, eventDescription);
        }
        public static string RequestQueryString(string key)
        {
            return HttpContext.Current.Request.QueryString[key];
        }
        /// <summary>
        /// Examples: "/news/a" gives "/news"; "/news" gives "" because the last slash is at index
        /// 0. A path with no slash gives index -1, and Substring throws.
        /// </summary>
        public static string GetParentPath(string path)
        {
            if (path == "/")
            {
                return "/";
            }
            int index = path.LastIndexOf("/");
            return path.Substring(0, index);
        }
        /// <summary>
        /// Returns the node at an alias path and, if it is missing, creates it and any missing
        /// ancestors by copying the default-culture versions. Recursion on the parent runs first,
        /// so each ancestor exists before a child is copied under it.
        /// </summary>
        public static TreeNode CreateNodePath(string aliaspath)
        {
            TreeProvider tree = GetTreeProvider();
            TreeNode node = tree.SelectSingleNode(aliaspath, TreePathTypeEnum.AliasPath);
            if (node == null)
            {
                string parentAliasPath = GetParentPath(aliaspath);
                CreateNodePath(parentAliasPath);
                string cultureCode = GetConfigValue("CMSDefaultCultureCode");
                // Example: with default "en-us", the missing "/de-de/news/a" is created by copying
                // "/en-us/news/a" under "/de-de/news".
                string path = "/" + cultureCode + RemoveCultureFromAliasPath(aliaspath);
                TreeNode copy = tree.CopyNode(path, parentAliasPath, TreePathTypeEnum.AliasPath, false);
                // Copy ACL as well...
                if (ConfigurationManager.AppSettings["CMSCopyAclOfTranslatedParentDocuments"] != null && ConfigurationManager.AppSettings["CMSCopyAclOfTranslatedParentDocuments"].ToLower().Trim() == "true")
                {
                    TreeNode orig = tree.SelectSingleNode(path, TreePathTypeEnum.AliasPath);
                    copy.SetValue("ACLID", orig.GetValue("ACLID"));
                    copy.Update();
                }
                return copy;
            }
            else
            {
                return node;
            }
        }
        /// <summary>
        /// Removes the base alias path prefix. The match is case-sensitive and requires a following
        /// slash, so "/site/news" gives "/news" while "/site" itself is returned unchanged.
        /// </summary>
        public static string RemoveBaseAliasPath(string aliasPath)
        {
            if ((aliasPath).StartsWith(ConfigurationManager.AppSettings["CMSWebSiteBaseAliasPath"] + "/"))
            {
                return (aliasPath).Substring((ConfigurationManager.AppSettings["CMSWebSiteBaseAliasPath"] + "").Length);
            }
            else
            {
                return aliasPath;
            }
        }
        /// <summary>
        /// Adds the base alias path unless the path is already the base or under it, compared
        /// case-insensitively. For example, "/news" becomes "/site/news".
        /// </summary>
        public static string AddBaseAliasPath(string aliasPath)
        {
            if (aliasPath.ToLower().StartsWith((ConfigurationManager.AppSettings["CMSWebSiteBaseAliasPath"] + "/").ToLower()) || aliasPath.ToLower() == (ConfigurationManager.AppSettings["CMSWebSiteBaseAliasPath"] + "").ToLower())
            {
                return aliasPath;
            }
            else
            {
                return ConfigurationManager.AppSettings["CMSWebSiteBaseAliasPath"] + aliasPath;
            }
        }
        public static string AddUrlExtension(string path)
        {
            if (ConfigurationManager.AppSettings["CMSFriendlyURLStyle"] != null && (ConfigurationManager.AppSettings["CMSFriendlyURLStyle"].Trim().ToLower() + "") != "")
            {
                // Root-like paths get no extension, so the root stays an address with no file
                // extension.
                if (path == "/" | path == "~" | path == "~/" | path == "~/.")
                {
                    return path;
                }
                else
                {
                    return path + ConfigurationManager.AppSettings["CMSFriendlyURLStyle"].Trim().ToLower();
                }
            }
            return path;
        }
        /// <summary>
        /// Same segment stripping as RemoveCultureFromAliasPath, but it accepts any object and has
        /// no empty check. A null or empty value with multilingual support on leaves Split with one
        /// part, and indexing [1] throws.
        /// </summary>
        public static string RemoveCultureFromPath(object path)
        {
            string removeCultureFromPath = null;
            string tmpPath = System.Convert.ToString(path);
            if (VB.Strings.Trim(VB.Strings.LCase(ConfigurationManager.AppSettings["CMSUseMultilingualSupport"] + "")) == "true")
            {
                removeCultureFromPath = tmpPath.Substring((tmpPath.Split('/')[1]).Length + 1);
            }
            else
            {
                removeCultureFromPath = tmpPath;
            }
            return removeCultureFromPath;
        }
        /// <summary>
        /// null is encoded as "", and other objects are converted with Convert.ToString first.
        /// </summary>
        public static string UrlPathEncode(object url)
        {
            string stringUrl = null;

            if (url != null)
            {
                stringUrl = System.Convert.ToString(url);
            }
            else
            {
                stringUrl = "";
            }

            return HttpContext.Current.Server.UrlPathEncode(stringUrl);
        }
        public static bool NotEmpty(object str)
        {
            // Convert.ToString returns "" for null and DBNull, so both count as empty.
            return ((System.Convert.ToString(str) + "") != "");
        }
        /// <summary>
        /// Turns stored region XML into HTML for a history view: each "region" element anywhere in
        /// the document becomes a bold id followed by a div with its text. It returns null for
        /// empty input and "" when there are no regions.
        /// </summary>
        public static string displayRegionsContent(string content)
        {
            if ((content + "") == "")
            {
                return null;
            }
            string restOfDisplayString = "";
            XmlDocument parmDoc = new XmlDocument();
            // With no resolver, external DTDs and entities referenced by the content are not
            // fetched while parsing.
            parmDoc.XmlResolver = null;
            parmDoc.LoadXml(content);
            XmlNodeList regionList = parmDoc.GetElementsByTagName("region");
            foreach (XmlNode region in regionList)
            {
                restOfDisplayString += "<b>" + region.Attributes["id"].Value + "</b>";
                restOfDisplayString += "<div class=\"ParagraphHistoryView\">";
                restOfDisplayString += region.InnerText;
                restOfDisplayString += "</div>";
            }
            return restOfDisplayString;
        }
        public static string GetPasswordHash(string password)
        {
            // Only "sha1", in any case, hashes the password; any other or missing format returns
            // the input unchanged.
            switch ((ConfigurationManager.AppSettings["CMSPasswordFormat"] + "").ToLower())
            {
                case "sha1":
                    return EncodeSHA1(password);
                default:
                    return password;
            }
        }
        /// <summary>
        /// Returns the SHA-1 hash as 40 uppercase hex characters. Each byte is padded to two
        /// digits, for example 0x0A gives "A" and then "0A". ASCII encoding turns characters
        /// outside ASCII into '?' before hashing.
        /// </summary>
        public static string EncodeSHA1(string txt)
        {
            System.Security.Cryptography.SHA1CryptoServiceProvider SHA1 = new System.Security.Cryptography.SHA1CryptoServiceProvider();

            byte[] bytes = SHA1.ComputeHash(ASCIIEncoding.ASCII.GetBytes(txt));

            txt = "";
            for (int i = 0; i <= bytes.Length - 1; i++)
            {
                txt += VB.Conversion.Hex(bytes[i]).PadLeft(2, '0').ToUpper();
            }

            return txt;
        }
        /// <summary>
        /// A "urlpathprefix" query value overrides the configured default. null and empty both
        /// become "", and the result is trimmed.
        /// </summary>
        public static string GetUrlPrefix()
        {
            string prefix = ConfigurationManager.AppSettings["CMSDefaultUrlPathPrefix"];

            if (HttpContext.Current.Request.QueryString["urlpathprefix"] != null)
            {
                prefix = HttpContext.Current.Request.QueryString["urlpathprefix"];
            }
            if (prefix == null || prefix == String.Empty)
            {
                prefix = "";
            }

            return prefix.Trim();
        }
        /// <summary>
        /// Builds an encoded public URL from an alias path. Example with multilingual support on,
        /// base "/site", style ".aspx", prefix "p" and application "/app": "/en-us/site/news"
        /// becomes "/site/news", then "/news", "/news.aspx", "/p/news.aspx" and finally
        /// "/app/p/news.aspx".
        /// </summary>
        public static string GetUrl(object aliasPath)
        {
            string strAliasPath = null;
            if (aliasPath == null)
            {
                strAliasPath = "/";
            }
            else
            {
                strAliasPath = System.Convert.ToString(aliasPath);
            }

            strAliasPath = RemoveCultureFromAliasPath(strAliasPath);
            strAliasPath = RemoveBaseAliasPath(strAliasPath);
            strAliasPath = AddUrlExtension(strAliasPath);

            // The prefix is applied only when a default prefix is configured and the path is
            // neither empty nor "/". The query value from GetUrlPrefix wins when it is present and
            // non-empty.
            if ((strAliasPath + "") != "" && strAliasPath != "/" && ConfigurationManager.AppSettings["CMSDefaultUrlPathPrefix"] != null && (ConfigurationManager.AppSettings["CMSDefaultUrlPathPrefix"].Trim() + "") != "")
            {
                if (GetUrlPrefix() == "")
                {
                    strAliasPath = "/" + ConfigurationManager.AppSettings["CMSDefaultUrlPathPrefix"].Trim() + strAliasPath;
                }
                else
                {
                    strAliasPath = "/" + GetUrlPrefix() + strAliasPath;
                }
            }

            // Add the application path to the URL
            if (HttpContext.Current.Request.ApplicationPath.EndsWith("/"))
            {
                strAliasPath = HttpContext.Current.Request.ApplicationPath.Substring(0, HttpContext.Current.Request.ApplicationPath.Length - 1) + strAliasPath;
            }
            else
            {
                strAliasPath = HttpContext.Current.Request.ApplicationPath + strAliasPath;
            }

            return HttpContext.Current.Server.UrlPathEncode(strAliasPath);
        }
        /// <summary>
        /// Like the single-argument GetUrl, except that a non-null, non-DBNull urlPath is used
        /// exactly as given, without culture or base alias removal. The extension, prefix and
        /// application path are then added the same way.
        /// </summary>
        public static string GetUrl(object aliasPath, object urlPath)
        {
            string strAliasPath = null;
            // The non-short-circuit | evaluates both comparisons; either null or DBNull falls back
            // to the alias path.
            if (urlPath == null | urlPath == System.DBNull.Value)
            {
                if (aliasPath == null)
                {
                    strAliasPath = "/";
                }
                else
                {
                    strAliasPath = System.Convert.ToString(aliasPath);
                }

                strAliasPath = RemoveCultureFromAliasPath(strAliasPath);
                strAliasPath = RemoveBaseAliasPath(strAliasPath);
            }
            else
            {
                strAliasPath = System.Convert.ToString(urlPath);
            }

            strAliasPath = AddUrlExtension(strAliasPath);
            if ((strAliasPath + "") != "" && strAliasPath != "/" && ConfigurationManager.AppSettings["CMSDefaultUrlPathPrefix"] != null && (ConfigurationManager.AppSettings["CMSDefaultUrlPathPrefix"].Trim() + "") != "")
            {
                if (GetUrlPrefix() == "")
                {
                    strAliasPath = "/" + ConfigurationManager.AppSettings["CMSDefaultUrlPathPrefix"].Trim() + strAliasPath;
                }
                else
                {
                    strAliasPath = "/" + GetUrlPrefix() + strAliasPath;
                }
            }

            // Add the application path to the URL
            if (HttpContext.Current.Request.ApplicationPath.EndsWith("/"))
            {
                strAliasPath = HttpContext.Current.Request.ApplicationPath.Substring(0, HttpContext.Current.Request.ApplicationPath.Length - 1) + strAliasPath;
            }
            else
            {
                strAliasPath = HttpContext.Current.Request.ApplicationPath + strAliasPath;
            }

            return HttpContext.Current.Server.UrlPathEncode(strAliasPath);
        }
    }
}
