using System;
using System.Data;
using System.Configuration;
using System.IO;
using System.Security.Principal;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Globalization;
using System.Threading;
using Microsoft.VisualBasic;

using Kentico.CMS.DataEngine;
using Kentico.CMS.EventLog;
using Kentico.CMS.TreeEngine;
using Kentico.CMS.MetadataEngine;

namespace Kentico.CMS.CMSDesk
{
    public class Functions
    {
        public static string GetConnectionString() 
        {
          return ConfigurationSettings.AppSettings["CMSConnectionString"];
        }


        public static TreeProvider GetTreeProvider()
        {
          TreeProvider Tree = new TreeProvider();
          Tree.Connection.ConnectionString = GetConnectionString();
          Tree.CombineWithDefaultCulture = false;
          
          // Set the CurrentUser
          Tree.UserID = GetUserID();

          return Tree;
        }


        /// <summary>
        /// Returns the current user's ID
        /// </summary>
        /// <returns>User's ID</returns>
        public static int GetUserID()
        {
            bool includeSessionCheck = true;
            if ((HttpContext.Current == null) || (HttpContext.Current.Session == null) || (HttpContext.Current.User == null))
            {
                //If there is no session nor user then return 0;
                return 0;
            }

            // check if the CMSUserID is empty lets calls the SetCurrentUserID - Default, for a very first time.
            if ((HttpContext.Current.Session["CMSUserID"] == null) && (HttpContext.Current.User.Identity.IsAuthenticated == includeSessionCheck))
            {
                SetCurrentUserID(HttpContext.Current.User.Identity.Name);
            }
            if (HttpContext.Current.Session["CMSUserID"] == null)
            {
                return 0;
            }

            return Convert.ToInt32(HttpContext.Current.Session["CMSUserID"]);
        }




        /// <summary>
        /// Returns the physical path to the files.
        /// </summary>
        /// <returns>The path</returns>
        public static string GetFilesPath()
        {
            return HttpContext.Current.Server.MapPath(ConfigurationSettings.AppSettings["CMSFilesFolder"]);
        }


        /// <summary>
        /// Returns true if the physical path is the files folder or lies inside it.
        /// </summary>
        /// <param name="path">Physical path</param>
        public static bool IsInFilesPath(string path)
        {
            string basePath = "" + GetFilesPath();
            string fullBase = Path.GetFullPath(basePath.Length == 0 ? "\\" : basePath).TrimEnd(Path.DirectorySeparatorChar);
            string fullPath = Path.GetFullPath(path).TrimEnd(Path.DirectorySeparatorChar);
            return string.Equals(fullPath, fullBase, StringComparison.OrdinalIgnoreCase) || fullPath.StartsWith(fullBase + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase);
        }


        /// <summary>
        /// Returns true if the web server runs a file of this name as code, so it may not be stored in the files folder.
        /// </summary>
        /// <param name="path">File name or path</param>
        public static bool IsServerCodeFile(string path)
        {
            return Array.IndexOf(new string[] { ".aspx", ".asmx", ".ashx", ".axd", ".asp", ".rem", ".soap", ".config" }, Path.GetExtension(path).ToLower()) >= 0;
        }


        /// <summary>
        /// Returns the physical path to the metadata.
        /// </summary>
        /// <returns>The path</returns>
        public static string GetMetadataPath()
        {
            return HttpContext.Current.Server.MapPath(ConfigurationSettings.AppSettings["CMSMetadataFolder"]);
        }


        /// <summary>
        /// Checks permissions on the given resource and permission
        /// </summary>
        /// <param name="resourceName"></param>
        /// <param name="permissionName"></param>
        /// <returns></returns>
        public static bool IsAuthorizedPerResource(string resourceName, string permissionName)
        {
            TreeSecurityProvider tree = new TreeSecurityProvider(Functions.GetTreeProvider());
            return tree.IsAuthorizedPerResource(resourceName, permissionName);
        }


        /// <summary>
        /// Checks permissions on the given node.
        /// </summary>
        /// <param name="path"></param>
        /// <param name="pathType"></param>
        /// <param name="permission"></param>
        /// <returns></returns>
        public static bool IsAuthorizedPerNode(string path, TreePathTypeEnum pathType, NodePermissionsEnum permission)
        {
            TreeSecurityProvider tree = new TreeSecurityProvider(Functions.GetTreeProvider());
            return tree.IsAuthorizedPerNode(path, pathType, permission);
        }


        /// <summary>
        /// Checks permissions on the given class.
        /// </summary>
        /// <param name="className"></param>
        /// <param name="permissionName"></param>
        /// <returns></returns>
        public static bool IsAuthorizedPerClass(string className, string permissionName)
        {
          TreeSecurityProvider tree = new TreeSecurityProvider(Functions.GetTreeProvider());
          return tree.IsAuthorizedPerClass(className, permissionName);
        }




        /// <summary>
        /// Sets the current user ID
        /// </summary>
        /// <param name="userName"></param>
        public static void SetCurrentUserID(string userName)
        {
          try
          {
            // If the userName is null then return without doing anything 
            if (userName + "" == "") { return; }

            GeneralConnection cn = new GeneralConnection(GetConnectionString());
            Object[,] parametersUserSelect = new Object[1, 3];
            DataSet UserDataSet = null;

            parametersUserSelect[0, 0] = "@UserName";
            parametersUserSelect[0, 1] = userName;

            UserDataSet = cn.ExecuteQuery("CMS.User.selectbyusername", parametersUserSelect);

            if (UserDataSet.Tables[0].Rows.Count > 0)
            {
              HttpContext.Current.Session["CMSUserID"] = UserDataSet.Tables[0].Rows[0]["UserID"];
            }
            else
            {
              return ;
            }

            // Set the UI cutlture and preferred content culture
            HttpContext.Current.Session.Remove("CMSUserPreferredUICulture");
            GetPreferredUICulture();
            GetPreferredContentCultureCode();
          }
          catch
          {
            HttpContext.Current.Session["CMSUserID"] = 0;
          }

        }

        /// <summary>
        /// Directory operations sync lock object
        /// </summary>
        public static object mDirectoryLock = new object();





        /// <summary>
        /// Redirect to the Access Denied page with information about the faield resource and permission
        /// </summary>
        /// <param name="resourceName">Resource name</param>
        /// <param name="permissionName">Permission name</param>
        public static void RedirectToAccessDenied(string resourceName, string permissionName)
        {
          string pathPrefix = HttpContext.Current.Request.ApplicationPath;
          // Remove the ending slash before adding the to the path
          if (pathPrefix.EndsWith("/"))
          {
              pathPrefix = pathPrefix.Substring(0, pathPrefix.Length - 1);
          }
          HttpContext.Current.Response.Redirect(pathPrefix + "/cmsdesk/accessdenied.aspx" + "?resource=" + resourceName + "&permission=" + permissionName);
        }
        




        /// <summary>
        /// Creates zero-length files in the specified directory. 
        /// </summary>
        /// <param name="path">Path to the file that should be created </param>
        /// <param name="startingPath">Starting physical path.</param>
        public static void EnsureDiskPath(string path, string startingPath)
        {
            Kentico.DirectoryUtilities.DirectoryHelper.EnsureDiskPath(path, startingPath);
        }




        /// <summary>
        /// Ensure that friendly URLs for the given node are working ok. 
        /// </summary>
        /// <param name="newAliasPath">New alias path</param>
        public static void EnsureFriendlyURL(string newAliasPath)
        {
          EnsureFriendlyURL(newAliasPath, "");
        }




        /// <summary>
        /// Copies files into the directory that was renamed.
        /// Before executing this method make sure that the data are already commited to the DB.
        /// </summary>
        /// <param name="newAliasPath">New alias path</param>
        /// <param name="oldAliasPath">Old alias path</param>
        public static void EnsureFriendlyURL(string newAliasPath, string oldAliasPath)
        {
          lock (mDirectoryLock)
          {
            string origAliasPath = newAliasPath;
            string origOldAliasPath = oldAliasPath;
            if (oldAliasPath == null)
            {
                oldAliasPath = "";
            }

            // Do not handle friendly URLs when they are not supported
            if (!IsUsingFriendlyURLs(newAliasPath))
            {
              return;
            }

            bool multilingualSupport = UseMultilingualSupport();

            // Remove the culture code from the alias path (if necessary)        
            if (multilingualSupport & (newAliasPath.Split('/').Length > 2))
            {
                newAliasPath = RemoveCultureFromAliasPath(newAliasPath);
                if (oldAliasPath.Split('/').Length > 2)
                {
                    oldAliasPath = RemoveCultureFromAliasPath(oldAliasPath);
                }
            }

            if (oldAliasPath + "" != "")
            {
                // Check if there is a folder for the old alias path
                string oldDiskPath = HttpContext.Current.Server.MapPath(AddWebApplicationPath(oldAliasPath));
                string newDiskPath = HttpContext.Current.Server.MapPath(AddWebApplicationPath(newAliasPath));

                if (Directory.Exists(oldDiskPath))
                {
                    EnsureDiskPath(newDiskPath, HttpContext.Current.Server.MapPath(Functions.GetWebApplicationVirtualPath()));
                    if (oldDiskPath != newDiskPath)
                    {
                        // Try to move the old directory
                        bool copyOperation = true;
                        try
                        {
                            Kentico.DirectoryUtilities.DirectoryHelper.MoveDirectory(oldDiskPath, newDiskPath);
                            copyOperation = false;
                        }
                        catch
                        {
                            // Unable to move - firstly make sure the copy operation is ok
                        }
                        if (copyOperation)
                        {
                            try
                            {
                                Kentico.DirectoryUtilities.DirectoryHelper.CopyDirectory(oldDiskPath, newDiskPath);
                            }
                            catch
                            {
                                // Unable to move or copy, do nothing
                            }
                        }
                    }
                }
                else
                {
                    EnsureFriendlyURL(origAliasPath);
                }

                if (Directory.Exists(GetFileFolderPath(origOldAliasPath + "/NOTHING")))
                {
                    // Ensure proper folder and move the content of the old folder to the new one
                    EnsureDiskPath(GetFileFolderPath(origAliasPath + "/NOTHING"), HttpContext.Current.Server.MapPath(Functions.GetWebApplicationVirtualPath()));
                    if (oldAliasPath != newAliasPath)
                    {
                        // Try to move the old directory    
                        bool copyOperation = true;
                        try
                        {
                            Kentico.DirectoryUtilities.DirectoryHelper.MoveDirectory(GetFileFolderPath(origOldAliasPath + "/NOTHING"), GetFileFolderPath(origAliasPath + "/NOTHING"));
                            copyOperation = false;
                        }
                        catch
                        {
                            // Unable to move - firstly make sure the copy operation is ok
                        }
                        if (copyOperation)
                        {
                            try
                            {
                                Kentico.DirectoryUtilities.DirectoryHelper.CopyDirectory(GetFileFolderPath(origOldAliasPath + "/NOTHING"), GetFileFolderPath(origAliasPath + "/NOTHING"));
                            }
                            catch
                            {
                                // Unable to move or copy, do nothing
                            }
                        }
                    }
                }
            }

            if (GenerateFriendlyUrlFiles())
            {
                // Create the default.aspx (if it doesn't exists)
                try
                {
                    string currentPath = HttpContext.Current.Server.MapPath(AddWebApplicationPath(newAliasPath + "/default.aspx"));
                    EnsureDiskPath(currentPath, HttpContext.Current.Server.MapPath(Functions.GetWebApplicationVirtualPath()));

                    if (!File.Exists(currentPath))
                    {
                        StreamWriter logFile = File.CreateText(currentPath);
                        logFile.WriteLine("This is an empty ASPX file. It's used by the URL rewriting engine. Please do not remove it.");
                        logFile.Flush();
                        logFile.Close();
                    }
                }
                catch
                {
                }
            }
          }
        }




        /// <summary>
        /// Removes real ASPX file and folder.
        /// Folder is delected only in the case you are removing a node with alias path.
        /// </summary>
        /// <param name="aliasPath">Node alias path</param>
        public static void DeleteFriendlyURL(string aliasPath)
        {
          lock (mDirectoryLock)
          {
            string currentPath = null;

            // Do not release the folder in case that the document is not the default culture version
            if (UseMultilingualSupport() & (aliasPath.Split('/').Length > 2))
            {
                if (Strings.Trim(Strings.LCase(aliasPath.Split('/')[1] + "")) != Strings.Trim(Strings.LCase(ConfigurationSettings.AppSettings["CMSDefaultCultureCode"] + "")))
                {
                    return;
                }
                aliasPath = RemoveCultureFromAliasPath(aliasPath);
            }

            // Delete the folder
            currentPath = HttpContext.Current.Server.MapPath(AddWebApplicationPath(aliasPath));
            if (Directory.Exists(currentPath))
            {
                try
                {
                    Directory.Delete(currentPath, true);
                }
                catch
                {
                }
            }

            // Delete the attachment directory
            if (Directory.Exists(GetAttachmentBaseDiskPath() + Strings.Replace(aliasPath, "/", "\\", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary)))
            {
                try
                {
                    Directory.Delete(GetAttachmentBaseDiskPath() + Strings.Replace(aliasPath, "/", "\\", 1, -1, Microsoft.VisualBasic.CompareMethod.Binary), true);
                }
                catch
                {
                }
            }
          }
        }




        /// <summary>
        /// Copy friendly URL
        /// </summary>
        /// <param name="sourceAliasPath">Source alias path</param>
        /// <param name="targetAliasPath">Target alias path</param>
        public static void CopyFriendlyURL(string sourceAliasPath, string targetAliasPath)
        {
          lock (mDirectoryLock)
          {
            if (!GenerateFriendlyUrlFiles())
            {
              return;
            }

            if (sourceAliasPath.ToLower().StartsWith(GetCMSWebSiteBaseAliasPath().ToLower()) & (sourceAliasPath.Length > GetCMSWebSiteBaseAliasPath().Length) & (targetAliasPath.StartsWith(GetCMSWebSiteBaseAliasPath()) & (targetAliasPath.Length > GetCMSWebSiteBaseAliasPath().Length)))
            {
              // Ignore if friendly urls are not used
              if (!IsUsingFriendlyURLs(sourceAliasPath))
              {
                return;
              }

              string sourceCulatureAliasPath = null;
              string destinationCulatureAliasPath = null;

              if ((UseMultilingualSupport()) & (sourceAliasPath.Split('/').Length > 2) & (targetAliasPath.Split('/').Length > 2))
              {
                  sourceCulatureAliasPath = RemoveCultureFromAliasPath(sourceAliasPath);
                  destinationCulatureAliasPath = RemoveCultureFromAliasPath(targetAliasPath);
              }
              else
              {
                  sourceCulatureAliasPath = sourceAliasPath;
                  destinationCulatureAliasPath = targetAliasPath;
              }
              string sourcePath = HttpContext.Current.Server.MapPath(AddWebApplicationPath(sourceCulatureAliasPath));
              string destinationPath = HttpContext.Current.Server.MapPath(AddWebApplicationPath(destinationCulatureAliasPath));

              if (Directory.Exists(sourcePath))
              {
                  try
                  {
                      EnsureDiskPath(destinationPath, HttpContext.Current.Server.MapPath(Functions.GetWebApplicationVirtualPath()));
                      CopyFolder(sourcePath, destinationPath);
                  }
                  catch (Exception)
                  {
                  }
              }

              if (Directory.Exists(GetFileFolderPath(sourceAliasPath + "/NOTHING")))
              {
                  EnsureDiskPath(GetFileFolderPath(targetAliasPath) + @"\nothing.txt", GetAttachmentBaseDiskPath());
                  CopyFolder(GetFileFolderPath(sourceAliasPath + "/NOTHING"), GetFileFolderPath(targetAliasPath + "/NOTHING"));
              }
            }
          }
        }




        /// <summary>
        /// Copies the attachment file to another document.
        /// </summary>
        /// <param name="sourceAliasPath">Source attachment alias path</param>
        /// <param name="targetAliasPath">Target document's alias path</param>
        public static void CopyAttachment(string sourceAliasPath, string targetAliasPath)
        {
          TreeProvider tree = GetTreeProvider();

          // Copy the file
          TreeNode node = tree.SelectSingleNode(sourceAliasPath, TreePathTypeEnum.AllCultures);

          if (node.ClassName.ToLower() != "cms.file")
          {
            return;
          }

          string fileName = Convert.ToString(node.GetValue("FileName"));

          string sourcePath = Functions.GetFileFolderPath(sourceAliasPath);
          string targetPath = Functions.GetFileFolderPath(targetAliasPath);

          if (!sourcePath.EndsWith("\\"))
          {
            sourcePath += "\\";
          }
          if (!targetPath.EndsWith("\\"))
          {
            targetPath += "\\";
          }

          EnsureDiskPath(targetPath, GetAttachmentBaseDiskPath());
          File.Copy(sourcePath + fileName, targetPath + fileName, true);
        }




        /// <summary>
        /// Moves the attachment file into new directory.
        /// </summary>
        /// <param name="oldAliasPath">Old attachment's alias path</param>
        /// <param name="newAliasPath">New attachment's alias path</param>
        public static void MoveAttachment(string oldAliasPath, string newAliasPath)
        {
          TreeProvider tree = GetTreeProvider();

          // Same as copy but rename and remove the old file at the end.
          TreeNode node = tree.SelectSingleNode(newAliasPath, TreePathTypeEnum.AllCultures);

          if (node.ClassName.ToLower() != "cms.file")
          {
            return;
          }

          string fileName = Convert.ToString(node.GetValue("FileName"));

          string sourcePath = Functions.GetFileFolderPath(oldAliasPath);
          string targetPath = Functions.GetFileFolderPath(newAliasPath);

          if (!sourcePath.EndsWith("\\"))
          {
            sourcePath += "\\";
          }

          if (!targetPath.EndsWith("\\"))
          {
            targetPath += "\\";
          }

          EnsureDiskPath(targetPath, GetAttachmentBaseDiskPath());
          File.Move(sourcePath + fileName, targetPath + fileName);
        }




        /// <summary>
        /// Gets the web application virtual path from configuration
        /// </summary>
        /// <returns>WebApplicationVirtualPath like "/CMS"</returns>
        public static string GetWebApplicationVirtualPath()
        {
          string applicationPath;
          if ((ConfigurationSettings.AppSettings["CMSWebApplicationVirtualPath"] == null) || (ConfigurationSettings.AppSettings["CMSWebApplicationVirtualPath"] + "" == ""))
          {
            applicationPath = "~/";
          }
          else
          {
            applicationPath = ConfigurationSettings.AppSettings["CMSWebApplicationVirtualPath"];
          }
          return applicationPath;
        }




        /// <summary>
        /// Adds web application path to the path
        /// </summary>
        /// <param name="path">Relative path</param>
        /// <returns>Path prefixed with the web application path</returns>
        public static string AddWebApplicationPath(string path)
        {
          if (!path.StartsWith("/"))
          {
            path = "/" + path;
          }
          string webAppPath = GetWebApplicationVirtualPath();

          string web = (webAppPath).TrimEnd('/');
          
          if (web + "" == "")
          {
            return path;
          }
          return (web) + path;
        }




        /// <summary>
        /// Gets the base alias path (it is used for duplicate website branches)
        /// </summary>
        /// <returns>The base alias path</returns>
        public static string GetCMSWebSiteBaseAliasPath()
        {
          return ConfigurationSettings.AppSettings["CMSWebSiteBaseAliasPath"] + "";
        }




        /// <summary>
        /// Copy folder into another destination
        /// </summary>
        /// <param name="sourceFolder">Source directory</param>
        /// <param name="targetFolder">Destination directory</param>
        private static void CopyFolder(string sourceFolder, string targetFolder)
        {
          Kentico.DirectoryUtilities.DirectoryHelper.CopyDirectory(sourceFolder, targetFolder);
        }


        /// <summary>
        /// Is friendly URL style enabled?
        /// </summary>
        /// <param name="aliasPath">Document's alias path</param>
        /// <returns>Returns true if friendly URL style is enabled for the document.</returns>
        public static bool IsUsingFriendlyURLs(string aliasPath)
        {
          TreeProvider tree = GetTreeProvider();

          // Ignore if friendly urls are not used
          TreeNode currentNode = tree.SelectSingleNode(aliasPath, TreePathTypeEnum.AllCultures);
          if (currentNode == null)
          {
            return false;
          }

          if (CMS.MetadataEngine.MetadataProvider.GetSettingsValue(currentNode.ClassName, "SupportFriendlyURLs") == "true")
          {
            return true;
          }

          return false;
        }


        /// <summary>
        /// True if multilungual support is enabled
        /// </summary>
        /// <returns>Returns true of multilingual suport is enabled.</returns>
        public static bool UseMultilingualSupport()
        {
          if (Strings.Trim(Strings.LCase(ConfigurationSettings.AppSettings["CMSUseMultilingualSupport"] + "")) == "true")
          {
            return true;
          }
          return false;
        }




        /// <summary>
        /// Removes culture code from alias path using the first found slash ('/') occurense.
        /// </summary>
        /// <param name="aliasPath">Document's original alias path</param>
        /// <returns>Returns the alias path without culture code.</returns>
        public static string RemoveCultureFromAliasPath(string aliasPath)
        {
          if ((aliasPath == null) || (aliasPath + "" == ""))
          {
            return "";
          }

          if (UseMultilingualSupport())
          {
              return aliasPath.Substring((aliasPath.Split('/')[1]).Length + 1);
          }
          return aliasPath;
        }



        /// <summary>
        /// Gets the multilingual alias path
        /// </summary>
        /// <param name="idpath">Document's ID path</param>
        /// <param name="requiredCulture">Required culture of the multilingual alias path</param>
        /// <returns>Multilingual alias path in required culture</returns>
        public static string GetMultilingualAliasPath(string idpath, string requiredCulture)
        {
          TreeNode currentNode = null;
          TreeProvider tree = GetTreeProvider();
          TreeNode defaultCultureNode = null;

          if (((string)idpath.Split('/')[1] + "") == "")
          {
            return "/";
          }

          currentNode = tree.SelectSingleNode(idpath, TreePathTypeEnum.Single);

          defaultCultureNode = tree.SelectSingleNode("/" + idpath.Split('/')[1], TreePathTypeEnum.Single);

          if (defaultCultureNode.ClassName.ToLower() == "cms.culture")
          {
            return "/" + requiredCulture + RemoveCultureFromAliasPath(Convert.ToString(currentNode.GetValue("AliasPath")));
          }
          return Convert.ToString(currentNode.GetValue("AliasPath"));
        }


        /// <summary>
        /// Gets the culture defined in the config
        /// </summary>
        /// <returns></returns>
        public static string GetDefaultCulture()
        {
          return ConfigurationSettings.AppSettings["CMSDefaultCultureCode"] + "";
        }


        /// <summary>
        /// Gets the preffered UI culture
        /// </summary>
        /// <returns></returns>
        public static System.Globalization.CultureInfo GetPreferredUICulture()
        {
          try
          {
            // If user is not signed in set the culture BUT do not remove the session object because
            // it will be loaded from user's settings
            if (GetUserID() == 0)
            {
              if ((GetDefaultCulture() + "") == "")
              {
                HttpContext.Current.Session["CMSUserPreferredUICulture"] = System.Threading.Thread.CurrentThread.CurrentCulture;
              }
              else
              {
                HttpContext.Current.Session["CMSUserPreferredUICulture"] = new System.Globalization.CultureInfo(GetDefaultCulture());
              }
            }

            // Get the prefered language from the profile
            if (HttpContext.Current.Session["CMSUserPreferredUICulture"] == null)
            {
              DataClass UserData = null;
              TreeProvider tree = GetTreeProvider();

              UserData = new DataClass("cms.user", GetUserID(), tree.Connection);
              if (Strings.Trim(System.Convert.ToString(UserData.GetValue("PreferredUICultureCode")) + "") != "")
              {
                HttpContext.Current.Session["CMSUserPreferredUICulture"] = new System.Globalization.CultureInfo(Strings.Trim(System.Convert.ToString(UserData.GetValue("PreferredUICultureCode")) + ""));
              }
              else
              {
                HttpContext.Current.Session["CMSUserPreferredUICulture"] = System.Threading.Thread.CurrentThread.CurrentCulture;
              }
            }

            System.Threading.Thread.CurrentThread.CurrentCulture = (System.Globalization.CultureInfo)HttpContext.Current.Session["CMSUserPreferredUICulture"];
            System.Threading.Thread.CurrentThread.CurrentUICulture = (System.Globalization.CultureInfo)HttpContext.Current.Session["CMSUserPreferredUICulture"];

            return (System.Globalization.CultureInfo)HttpContext.Current.Session["CMSUserPreferredUICulture"];
          }
          catch 
          {
            return System.Threading.Thread.CurrentThread.CurrentCulture;
          }
        }


        /// <summary>
        /// Gets the preferred content culture
        /// </summary>
        /// <returns></returns>
        public static string GetPreferredContentCultureCode()
        {
          if (GetUserID() == 0)
          {
            return "";
          }

          if (HttpContext.Current.Session["CMSPreferredCulture"] == null)
          {
            // Load default culture from the confing file
            HttpContext.Current.Session["CMSPreferredCulture"] = ConfigurationSettings.AppSettings["CMSDefaultCultureCode"] + "";
            HttpContext.Current.Response.Cookies.Add(new HttpCookie("CMSPreferredCulture", ConfigurationSettings.AppSettings["CMSDefaultCultureCode"] + ""));

            // Get the prefered language from the profile
            DataClass UserData = null;
            TreeProvider tree = GetTreeProvider();

            UserData = new DataClass("cms.user", GetUserID(), tree.Connection);
            if (Strings.Trim(System.Convert.ToString(UserData.GetValue("PreferredContentCultureCode")) + "") != "")
            {
              HttpContext.Current.Session["CMSPreferredCulture"] = Strings.Trim(System.Convert.ToString(UserData.GetValue("PreferredContentCultureCode")) + "");
              HttpContext.Current.Response.Cookies.Add(new HttpCookie("CMSPreferredCulture", Strings.Trim(System.Convert.ToString(UserData.GetValue("PreferredContentCultureCode")) + "")));
            }
          }

          return System.Convert.ToString(HttpContext.Current.Session["CMSPreferredCulture"]);
        }




        /// <summary>
        /// Gets user's starting path (section)
        /// </summary>
        /// <returns>The starting path</returns>
        public static string GetUsersStartingPath()
          {
            string Path = "/";
            TreeProvider tree = null;
            DataClass UserData = null;
            TreeNode startingNode;

            // Initialize user starting path
            tree = GetTreeProvider();
            UserData = new DataClass("cms.user", GetUserID(), tree.Connection);
            if (UserData.IsEmpty())
            {
              return "/";
            }

            if (Strings.Trim(System.Convert.ToString(UserData.GetValue("StartingAliasPath")) + "") != "")
            {
              startingNode = tree.SelectSingleNode(Strings.Trim(System.Convert.ToString(UserData.GetValue("StartingAliasPath")) + ""), TreePathTypeEnum.AllCultures);
              
              if (startingNode != null)
              {
                Path = System.Convert.ToString(startingNode.GetValue("idpath"));
              }
              else
              {
                throw new ApplicationException("Invalid starting path.");
              }
            }

            return Path;
          }




        /// <summary>
        /// Gets user's starting path (section)
        /// </summary>
        /// <returns>The starting path</returns>
        public static string GetUsersStartingAliasPath()
        {
          string Path = "";
          TreeProvider tree = null;
          DataClass UserData = null;

          // Initialize user starting path
          tree = GetTreeProvider();
          UserData = new DataClass("cms.user", GetUserID(), tree.Connection);
          if (!UserData.IsEmpty())
          {
            Path = Strings.Trim(System.Convert.ToString(UserData.GetValue("StartingAliasPath")) + "");
          }

          if ((Path + "") == "")
          {
            Path = "/";
          }

          return Path;
        }



        /// <summary>
        /// Gets the tree node (if multilingual version is turned on return the document version of the appropriate culture)
        /// </summary>
        /// <param name="idPath">Document's ID path</param>
        /// <param name="cultureCode">Document's culture</param>
        /// <returns>The tree node</returns>
        public static TreeNode GetNodeByIDPathAndCulture(string idPath, string cultureCode)
        {
          TreeProvider tree = null;
          TreeNode currentNode = null;
          string aliasPath = null;

          tree = GetTreeProvider();
          currentNode = tree.SelectSingleNode(idPath, TreePathTypeEnum.Single);

          if (UseMultilingualSupport() & ((cultureCode + "") != ""))
          {
            // Access the current version of the correct culture
            aliasPath = Convert.ToString(currentNode.GetValue("AliasPath"));
            currentNode = tree.SelectSingleNode("/" + cultureCode + RemoveCultureFromAliasPath(aliasPath), TreePathTypeEnum.AllCultures);
          }

          return currentNode;
        }



        /// <summary>
        /// Redirect to unlicensed page if is Express Edition of the Kentico CMS
        /// </summary>
        /// <param name="featureName">Name of the feature</param>
        /// <returns>Always false</returns>
        public static bool RedirectExpressEdition(string featureName)
        {
            if (Kentico.LicenseProvider.LicenseManager.GetProductCode() == "CX")
            {
                string pathPrefix = HttpContext.Current.Request.ApplicationPath;
                // Remove the ending slash before adding the to the path
                if (pathPrefix.EndsWith("/"))
                {
                    pathPrefix = pathPrefix.Substring(0, pathPrefix.Length - 1);
                }
                HttpContext.Current.Response.Redirect(pathPrefix + "/cmsdesk/editionerror.aspx" + "?feature=" + featureName);
            }

            return false;
        }


        /// <summary>
        /// Get datarow value from the tree engine
        /// </summary>
        /// <param name="classId">Class identifier</param>
        /// <param name="columnName">Column name</param>
        /// <returns>Datarow with the specified information</returns>
        public static object GetClassDRValue(int classId, string columnName)
        {
            DataRow dr = ClassInformationProvider.GetClassRow(classId, GetTreeProvider());
            return dr[columnName];
        }

        /// <summary>
        /// Deletes attachment and the resized images.
        /// </summary>
        /// <param name="aliasPath">Attachment's alias path</param>
        public static void DeleteAttachment(string aliasPath)
        {
            TreeProvider tree = GetTreeProvider();
            TreeNode node = null;
            string filePath = null;

            node = tree.SelectSingleNode(aliasPath, TreePathTypeEnum.AllCultures);
            if ((node != null) &&
                (node.ClassName.ToLower() == "cms.file"))
            {
                filePath = GetFileFolderPath(aliasPath);
                if (!filePath.EndsWith(@"\"))
                {
                    filePath += @"\";
                }
                filePath += Convert.ToString(node.GetValue("FileName"));

                if (File.Exists(filePath))
                {
                    try
                    {
                        File.Delete(filePath);
                        deleteAllResizedImages(aliasPath, Convert.ToString(node.GetValue("FileName")));
                    }
                    catch
                    {
                    }
                }
            }
        }

        /// <summary>
        /// Delete attachment file
        /// </summary>
        /// <param name="aliasPath">Attachment alias path</param>
        /// <param name="fileName">File name</param>
        public static void DeleteAttachment(string aliasPath, string fileName)
        {
            string filePath = null;

            filePath = GetFileFolderPath(aliasPath);
            if (!filePath.EndsWith(@"\"))
            {
                filePath += @"\";
            }
            filePath += fileName;

            if (File.Exists(filePath))
            {
                try
                {
                    File.Delete(filePath);
                    deleteAllResizedImages(aliasPath, fileName);
                }
                catch
                {
                }
            }
        }

        public static void deleteAllResizedImages(string aliasPath, string filename) {
          string extension = System.IO.Path.GetExtension(filename);
          string pureFileName = System.IO.Path.GetFileNameWithoutExtension(filename);
          string filePath = GetFileFolderPath(aliasPath);

          //Get the files in the folder
          string[] allFiles = Directory.GetFiles(filePath);

          foreach (string file in allFiles)
          {
            if ((file != filePath + @"\" + filename) && (file.StartsWith(filePath + @"\" + pureFileName + "_resize_")) && (file.EndsWith(extension)))
            {
              File.Delete(file);
            }
          }
        }


        /// <summary>
        /// Returns attachment's disk base path
        /// </summary>
        /// <returns>The base path</returns>
        public static string GetAttachmentBaseDiskPath()
        {
            if ((ConfigurationSettings.AppSettings["CMSAttachmentsFolder"] != null) && (ConfigurationSettings.AppSettings["CMSAttachmentsFolder"] + "" != ""))
            {
                // If the path starts with / it must be translate to the disk path since / is not a file system drive letter
                if (ConfigurationSettings.AppSettings["CMSAttachmentsFolder"].StartsWith("/"))
                {
                    return HttpContext.Current.Server.MapPath(ConfigurationSettings.AppSettings["CMSAttachmentsFolder"]);
                }
                return ConfigurationSettings.AppSettings["CMSAttachmentsFolder"];
            }
            else if (Functions.GetWebApplicationVirtualPath() + "" != "")
            {
                return HttpContext.Current.Server.MapPath(GetWebApplicationVirtualPath()) + "";
            }

            return HttpContext.Current.Server.MapPath("~/.");
        }


        /// <summary>
        /// Returns attachment's disk physical path
        /// </summary>
        /// <param name="aliasPath">Attachment's alias path</param>
        /// <returns>Attachment's disk physical path</returns>
        public static string GetFileFolderPath(string aliasPath)
        {
          string FilePath = "";

          aliasPath = RemoveCultureFromAliasPath(aliasPath);

          // special files folder
          if ((aliasPath.ToLower()).StartsWith("/files"))
          {

            // Special files folder
            if ((ConfigurationSettings.AppSettings["CMSFilesFolder"] != null) && (ConfigurationSettings.AppSettings["CMSFilesFolder"] + "" != ""))
            {
              FilePath = HttpContext.Current.Server.MapPath(ConfigurationSettings.AppSettings["CMSFilesFolder"]);
            }
            else
            {
              FilePath = HttpContext.Current.Server.MapPath("~/files");
            }

            // Remove the /files from the alias path
            aliasPath = aliasPath.Substring("/files".Length);
          }
          else
          {
            FilePath = GetAttachmentBaseDiskPath();
          }

          // Remove ending '\' if exists
          if (FilePath.EndsWith(@"\"))
          {
            FilePath = FilePath.Substring(0, FilePath.Length - 1);
          }

          string[] arr = aliasPath.Split('/');

          aliasPath = aliasPath.Substring(0, aliasPath.Length - arr[arr.Length - 1].Length);

          if (aliasPath.EndsWith("/"))
          {
            aliasPath = aliasPath.Substring(0, aliasPath.Length - 1);
          }

          FilePath += aliasPath.Replace('/', '\\');

          return FilePath;
        }



        /// <summary>
        /// Checks the system permissions. Returns empty string if OK or description of the error in case of 
        /// insufficent system permissions.
        /// </summary>
        /// <returns></returns>
        public static string CheckSystemPermissions()
        {
          string result = "";

          try
          {
            StreamWriter logFile = null;
            string Path = null;

            Path = HttpContext.Current.Server.MapPath("~/testsystemsettings_" + HttpContext.Current.Session.SessionID + ".txt");
            logFile = File.CreateText(Path);

            logFile.WriteLine("Test of permissions.");
            logFile.Flush();
            logFile.Close();

            if (File.Exists(HttpContext.Current.Server.MapPath("~/configuration.xml")))
            {
              logFile = File.AppendText(HttpContext.Current.Server.MapPath("~/configuration.xml"));
              logFile.Close();
            }

            File.Delete(Path);
          }
          catch (Exception)
          {
            result += ResMan.GetString("CheckSystemPermissions.ErrorDiskAccess").Replace("#ACCOUNT#", WindowsIdentity.GetCurrent().Name) + " " + HttpContext.Current.Server.MapPath("~/.");

          }

          return result;
        }



        /// <summary>
        /// True if the file for friendly URLs should be generated
        /// </summary>
        /// <returns></returns>
        public static bool GenerateFriendlyUrlFiles()
        {
          if ((ConfigurationSettings.AppSettings["CMSGenerateFriendlyUrlFiles"] != null) && (ConfigurationSettings.AppSettings["CMSGenerateFriendlyUrlFiles"].Trim().ToLower() == "false"))
          {
            return false;
          }
          return true;
        }




        /// <summary>
        /// Retrieves the URL for given AliasPath.
        /// </summary>
        /// <param name="aliasPath">Node alias path.</param>
        /// <returns>URL as a string.</returns>
        public static string GetUrlForAliasPath(string aliasPath)
        {
          string url = "";
          aliasPath = aliasPath + "";

          if (aliasPath.ToLower() == (ConfigurationSettings.AppSettings["CMSWebSiteBaseAliasPath"] + "").ToLower())
          {
            aliasPath = "";
          }
          else if (aliasPath.StartsWith(ConfigurationSettings.AppSettings["CMSWebSiteBaseAliasPath"] + "/"))
          {
            aliasPath = aliasPath.Substring((ConfigurationSettings.AppSettings["CMSWebSiteBaseAliasPath"] + "").Length);
          }

          if ((ConfigurationSettings.AppSettings["CMSFriendlyURLStyle"] != null) && (ConfigurationSettings.AppSettings["CMSFriendlyURLStyle"].Trim().ToLower() + "" != ""))
          {
            if ((aliasPath == "/") | (aliasPath + "" == ""))
            {
              url = aliasPath;
            }
            else
            {
              url = aliasPath + ConfigurationSettings.AppSettings["CMSFriendlyURLStyle"].Trim().ToLower();
            }
          }
          else
          {
            url = aliasPath;
          }

          // Prepend prefix
          if ((url + "" != "") && (url != "/") && ((ConfigurationSettings.AppSettings["CMSDefaultUrlPathPrefix"] != null) && ((ConfigurationSettings.AppSettings["CMSDefaultUrlPathPrefix"].Trim() + "") != "")))
          {
            url = "/" + ConfigurationSettings.AppSettings["CMSDefaultUrlPathPrefix"].Trim() + url;
          }

          return AddWebApplicationPath(url);
        }




        /// <summary>
        /// Gets value form the config.
        /// </summary>
        /// <param name="key">Key to search for.</param>
        /// <returns>Result string.</returns>
        public static string GetConfigValue(string key)
        {
          if (ConfigurationSettings.AppSettings[key] == null)
          {
            return "";
          }
          
          return (System.Convert.ToString(ConfigurationSettings.AppSettings[key])).Trim();
        }




        /// <summary>
        /// Log event to the system log
        /// </summary>
        /// <param name="eventType">Event type code</param>
        /// <param name="source">Source of the log</param>
        /// <param name="eventCode">Event code</param>
        /// <param name="nodeId">Node ID (if applicable)</param>
        /// <param name="nodeNamePath">Node name path (if applicable)</param>
        /// <param name="eventDescription">Description of the event</param>
        public static void LogEvent(string eventType, string source, string eventCode, int nodeId, string nodeNamePath, string eventDescription)
        {
          TreeProvider tree = GetTreeProvider();
          EventLogProvider log = new EventLogProvider(tree.Connection);
          log.LogEvent(eventType, DateAndTime.Now, source, eventCode, tree.UserID, HttpContext.Current.User.Identity.Name, nodeId, nodeNamePath, HttpContext.Current.Request.UserHostAddress, eventDescription);
        }




        /// <summary>
        /// Gets an query string variable by using the specified key.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <returns>The requested value.</returns> 
        public static string RequestQueryString(string key)
        {
          return (HttpContext.Current.Request.QueryString[key]);
        }





        /// <summary>
        /// Gets the parent path in UNIX notation
        /// </summary>
        /// <param name="path">Path</param>
        /// <returns></returns>
        public static string GetParentPath(string path)
        {
          if (path == "/")
          {
            return "/";
          }

          return path.Substring(0, path.LastIndexOf("/"));
        }




        /// <summary>
        /// Checks if node exists, in other case creates it (used in replication only).
        /// </summary>
        /// <param name="aliaspath">Node alias path</param>
        /// <returns>Node information</returns>
        public static TreeNode CreateNodePath(string aliaspath)
          {
            TreeProvider tree = GetTreeProvider();

            // Check to see if the doc exists
            TreeNode node = tree.SelectSingleNode(aliaspath, TreePathTypeEnum.AllCultures);
            if (node != null)
            {
              return node;
            }
            else
            {
              string parentAliasPath = Functions.GetParentPath(aliaspath);
              Functions.CreateNodePath(parentAliasPath);
              string defaultCulture = GetConfigValue("CMSDefaultCultureCode");
              string noncultureAliasPath = "/" + defaultCulture + RemoveCultureFromAliasPath(aliaspath);
              node = tree.CopyNode(noncultureAliasPath, parentAliasPath, TreePathTypeEnum.AllCultures, false);

              // Copy ACLID of the non-culture version of the documen into this culture version because of consistentcy reasons
              if ((ConfigurationSettings.AppSettings["CMSCopyAclOfTranslatedParentDocuments"] != null) && (ConfigurationSettings.AppSettings["CMSCopyAclOfTranslatedParentDocuments"].ToLower().Trim() == "true"))
              {
                  TreeNode nonCultureNode = tree.SelectSingleNode(noncultureAliasPath, TreePathTypeEnum.AllCultures);
                  node.SetValue("ACLID", nonCultureNode.GetValue("ACLID"));
                  node.Update();
              }

              return node;
            }
          }
        



        /// <summary>
        /// Removes the base alias path cut it off the path.
        /// </summary>
        /// <param name="aliasPath">Document's alias path</param>
        /// <returns>Document's alias path without the base alias path.</returns>
        public static string RemoveBaseAliasPath(string aliasPath)
          {
            if (aliasPath.ToLower().StartsWith((ConfigurationSettings.AppSettings["CMSWebSiteBaseAliasPath"] + "/").ToLower()))
            {
              return aliasPath.Substring((ConfigurationSettings.AppSettings["CMSWebSiteBaseAliasPath"] + "").Length);
            }
            return aliasPath;
          }



        /// <summary>
        /// Translates regions' contents into a string that can be easily converted to HTML.
        /// </summary>
        /// <param name="content">Headers' contents</param>
        /// <returns>The user-friendly regions' contents</returns>
        public static String displayRegionsContent(string content)
        {
          string resultHTML = "";

          // Test the content
          if (content + "" == "") { return null; };

          // Retrieve regions from the XML structure
          System.Xml.XmlDocument xmlDoc = new System.Xml.XmlDocument();
          xmlDoc.XmlResolver = null;
          xmlDoc.LoadXml(content);
          System.Xml.XmlNodeList nodeList = xmlDoc.GetElementsByTagName("region");

          foreach (System.Xml.XmlNode node in nodeList)
          {
             resultHTML += "<b>" + node.Attributes["id"].Value + "</b>";
             resultHTML += "<div class=\"ParagraphHistoryView\">";
             resultHTML += node.InnerText;
             resultHTML += "</div>";
          }

          return resultHTML;
        }




        /// <summary>
        /// Adds the extension to friendly url if extension is defined.
        /// </summary>
        /// <param name="path">Original path</param>
        /// <returns>Same as the original path but with extension</returns>
        public static string AddUrlExtension(string path)
          {
            if ((ConfigurationSettings.AppSettings["CMSFriendlyURLStyle"] != null) && (ConfigurationSettings.AppSettings["CMSFriendlyURLStyle"].Trim().ToLower() + "" != ""))
            {
              // Not for the base web url
              if ((path == "/") | (path == "~") | (path == "~/") | (path == "~/."))
              {
                return path;
              }
              else
              {
                return path + ConfigurationSettings.AppSettings["CMSFriendlyURLStyle"].Trim().ToLower();
              }
            }
              return path;
          }


        /// <summary>
        /// Removes culture from the path if friendly urls are not used (will not do anything) 
        /// or if multilingual site and the url signalizes CultureLink
        /// </summary>
        /// <param name="path">Path to proces</param>
        /// <returns>Path without culture code</returns>
        public static string RemoveCultureFromPath(object path)
        {
          string remainingPath = null;
          string cmsAliasPath = Convert.ToString(path);

          if (Strings.Trim(Strings.LCase(ConfigurationSettings.AppSettings["CMSUseMultilingualSupport"] + "")) == "true")
          {
              remainingPath = cmsAliasPath.Substring((cmsAliasPath.Split('/')[1]).Length + 1);
          }
          else
          {
            remainingPath = cmsAliasPath;
          }

          return remainingPath;
        }




        /// <summary>
        /// Encodes URL path. Use this EncodeUrl instead of Server.UrlPathEncode because this method can encode
        /// null parametrs.
        /// </summary>
        /// <param name="url">URL to encode. If null then return empty string.</param>
        /// <returns>Encoded URL</returns>
        public static string UrlPathEncode(object url)
          {
            string URL = null;

            if (url != null)
            {
              URL = System.Convert.ToString(url);
            }
            else
            {
              URL = "";
            }

            return HttpContext.Current.Server.UrlPathEncode(URL);
          }




        /// <summary>
        /// Check if the current page is install.aspx, if not redirec the page onto the install page.
        /// </summary>
        /// <returns>Return true if the redirection has been issued.</returns>
        public static bool InstallRedirect()
          {
            if (HttpContext.Current.Request.Path.ToLower().IndexOf("install.aspx") >= 0)
            {
              return false;
            }

            if ((ConfigurationSettings.AppSettings["CMSConnectionString"] + "") == "")
            {
              string CmsDeskPath = System.Convert.ToString(ConfigurationSettings.AppSettings["CMSDeskVirtualPath"]);

              if (CmsDeskPath + "" == "")
              {
                CmsDeskPath = "~/cmsdesk";
              }

              if (CmsDeskPath.EndsWith("/"))
              {
                CmsDeskPath = CmsDeskPath.TrimEnd('/');
              }

              if (CmsDeskPath.StartsWith("~"))
              {
                string prefix = HttpContext.Current.Request.ApplicationPath;

                // Remove the ending slash before adding the to the path
                if (prefix.EndsWith("/"))
                {
                  prefix = prefix.Substring(0, prefix.Length - 1);
                }

                CmsDeskPath = prefix + CmsDeskPath.TrimStart('~');
              }
              
              HttpContext.Current.Response.Redirect(CmsDeskPath + "/install.aspx");
              return true;
            }

            return false;
          }



        /// <summary>
        /// Returns true if the parameter not null and not empty.
        /// </summary>
        /// <param name="str">String with value</param>
        /// <returns></returns>
        public static bool NotEmpty(Object str)
          {
            return !(Convert.ToString(str) + "" == "");
          }



        /// <summary>
        /// Return the virtual path of CMS Desk
        /// </summary>
        /// <returns>Virtual path to CMS Desk</returns>
        public static string GetCMSDeskPath()
        {
          string CmsDeskPath = System.Convert.ToString(ConfigurationSettings.AppSettings["CMSDeskVirtualPath"]);

          if (CmsDeskPath + "" == "")
          {
            CmsDeskPath = "~/cmsdesk";
          }

          if (CmsDeskPath.EndsWith("/"))
          {
            CmsDeskPath = CmsDeskPath.TrimEnd('/');
          }

          return CmsDeskPath;
        }


        /// <summary>
        /// Return the requested URL without its query string.
        /// </summary>
        /// <returns>Raw URL.</returns>
        public static string GetRawPath()
        {
          string rawUrl = HttpContext.Current.Request.RawUrl;

          int where = rawUrl.IndexOf("?");
          
          if (where >= 0)
          {
              rawUrl = rawUrl.Substring(0, where);
          }

          return rawUrl;
        }

        
        /// <summary>
        /// Get URL prefix.
        /// </summary>
        /// <returns></returns>
        public static string GetUrlPrefix()
          {
            string prefix = System.Configuration.ConfigurationSettings.AppSettings["CMSDefaultUrlPathPrefix"];

            // If the parameter is spec-ed use it 
            if (HttpContext.Current.Request.QueryString["urlpathprefix"] != null)
            {
              prefix = HttpContext.Current.Request.QueryString["urlpathprefix"];
            }

            // Ensure the empty string
            if ((prefix == null)| (prefix == string.Empty))
            {
              prefix = "";
            }

            return prefix.Trim();
          }



        /// <summary>
        /// Gets the Url for hyperlink anchor.
        /// </summary>
        /// <param name="aliasPath">Node alias path</param>
        /// <returns>URL adress.</returns>
        public static string GetUrl(Object aliasPath)
        {
            string url = null;

            // If the url path is null use null value
            if (aliasPath == null)
            {
                url = "/";
            }
            else
            {
                url = Convert.ToString(aliasPath);
            }

            url = RemoveCultureFromAliasPath(url);
            url = RemoveBaseAliasPath(url);
            url = AddUrlExtension(url);

            // Prepend prefix
            if ((url + "" != "") && (url != "/") && ((ConfigurationSettings.AppSettings["CMSDefaultUrlPathPrefix"] != null) && ((ConfigurationSettings.AppSettings["CMSDefaultUrlPathPrefix"].Trim() + "") != "")))
            {
              if (GetUrlPrefix() == "")
              {
                url = "/" + ConfigurationSettings.AppSettings["CMSDefaultUrlPathPrefix"].Trim() + url;
              }
              else
              {
                url = "/" + GetUrlPrefix() + url;
              }
            }

            // Make sure there is no ending '/'
            if (HttpContext.Current.Request.ApplicationPath.EndsWith("/"))
            {
                url = HttpContext.Current.Request.ApplicationPath.Substring(0, HttpContext.Current.Request.ApplicationPath.Length - 1) + url;
            }
            else
            {
                url = HttpContext.Current.Request.ApplicationPath + url;
            }

            
            // HttpUtility's: Mono's Server.UrlPathEncode encodes the slashes too
            return HttpUtility.UrlPathEncode(url);
        }




        /// <summary>
        /// Gets the Url for hyperlink anchor.
        /// </summary>
        /// <param name="aliasPath">Node alias path</param>
        /// <param name="urlPath">Node URL path</param>
        /// <returns>URL adress.</returns>
        public static string GetUrl(Object aliasPath, Object urlPath)
        {
          string url = null;

          // If the url path is defined use it, do not add prefix, extension, etc...
          if ((urlPath == null) | (urlPath == DBNull.Value))
          {
            // If the url path is null use null value
            if (aliasPath == null)
            {
              url = "/";
            }
            else
            {
              url = Convert.ToString(aliasPath);
            }

            url = RemoveCultureFromAliasPath(url);
            url = RemoveBaseAliasPath(url);
          }
          else
          {
            url = Convert.ToString(urlPath);
          }

          url = AddUrlExtension(url);

          // Prepend prefix
          if ((url + "" != "") && (url != "/") && ((ConfigurationSettings.AppSettings["CMSDefaultUrlPathPrefix"] != null) && ((ConfigurationSettings.AppSettings["CMSDefaultUrlPathPrefix"].Trim() + "") != "")))
          {
            if (GetUrlPrefix() == "")
            {
              url = "/" + ConfigurationSettings.AppSettings["CMSDefaultUrlPathPrefix"].Trim() + url;
            }
            else
            {
              url = "/" + GetUrlPrefix() + url;
            }
          }

          // Make sure there is no ending '/'
          if (HttpContext.Current.Request.ApplicationPath.EndsWith("/"))
          {
              // Cannot just trim because document URLs could end with / too (eg. default.aspx inside the document folder /folder1/default.aspx -> /folder1/)
              url = HttpContext.Current.Request.ApplicationPath.Substring(0, HttpContext.Current.Request.ApplicationPath.Length - 1) + url;
          }
          else
          {
              url = HttpContext.Current.Request.ApplicationPath + url;
          }
          

          // HttpUtility's: Mono's Server.UrlPathEncode encodes the slashes too
          return HttpUtility.UrlPathEncode(url);
        }
    }
}
