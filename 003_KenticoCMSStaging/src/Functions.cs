using System;
using System.Configuration;
using System.Data;
using System.Threading;
using System.Web;
using System.Web.UI.HtmlControls;
using Kentico.CMS.DataEngine;
using Kentico.CMS.TreeEngine;
using System.Security.Cryptography.X509Certificates;
using Kentico.CMS.MetadataEngine;
using Microsoft.Web.Services3.Security.Tokens;
using Microsoft.Web.Services3.Security;
using Microsoft.Web.Services3.Addressing;
using Microsoft.Web.Services3;
using Action = Microsoft.Web.Services3.Addressing.Action;
using System.Globalization;
using Microsoft.VisualBasic;
using Kentico.DirectoryUtilities;

namespace Kentico.CMS.Staging
{
    /// <summary>
    /// Utility functions
    /// </summary>
    public class Functions
    {
        /// <summary>
        /// Returns the connection string of project
        /// </summary>
        /// <returns></returns>
        public static string GetConnectionString()
        {
            return ConfigurationManager.AppSettings["CMSConnectionString"];
        }


        /// <summary>
        /// Returns tree provider with desired connection string
        /// </summary>
        public static TreeProvider GetTreeProvider()
        {
            // Content culture is not merged with the default culture, so queries see only the
            // exact culture.
            TreeProvider treeprovider = new TreeProvider();
            treeprovider.Connection.ConnectionString = GetConnectionString();
            treeprovider.CombineWithDefaultCulture = false;
            treeprovider.UserID = GetUserID();
            return treeprovider;
        }


        /// <summary>
        /// Returns the current UserID of user logged on smart page
        /// </summary>
        public static int GetUserID()
        {
            // Update login for form authentication
            if ((HttpContext.Current.Session["CMSUserID"] == null) && HttpContext.Current.User.Identity.IsAuthenticated)
            {
                // Under forms authentication the session can be empty while the cookie still holds
                // a login, so the user ID is looked up again by name.
                SetCurrentUserID(HttpContext.Current.User.Identity.Name);
            }

            if (HttpContext.Current.Session["CMSUserID"] == null)
            {
                // 0 means no CMS user; callers treat it as anonymous.
                return 0;
            }

            return Convert.ToInt32(HttpContext.Current.Session["CMSUserID"]);
        }


        public static void SetCurrentUserID(string userName)
        {
            // Nothing to do without a user name
            if ((userName + "") == "")
            {
                return;
            }

            GeneralConnection con = new GeneralConnection(GetConnectionString());
            object[,] parameters = new object[1, 3];
            DataSet ds = null;

            parameters[0, 0] = "@UserName";
            parameters[0, 1] = userName;
            ds = con.ExecuteQuery("CMS.User.selectbyusername", parameters);

            // A name with no matching user leaves the session empty, and the culture steps are
            // skipped.
            if (ds.Tables[0].Rows.Count > 0)
            {
                HttpContext.Current.Session["CMSUserID"] = ds.Tables[0].Rows[0]["UserID"];
            }
            else
            {
                return;
            }

            // Get the user's culture and store it in the session
            HttpContext.Current.Session.Remove("CMSUserPreferredUICulture");
            GetPreferredUICulture();
            GetPreferredContentCultureCode();
        }


        /// <summary>
        ///  Gets the prefered culture of the CMS user
        /// </summary>
        public static string GetPreferredCulture()
        {
            if (HttpContext.Current.Session["CMSPreferredCulture"] == null)
            {
                HttpContext.Current.Session["CMSPreferredCulture"] = ConfigurationManager.AppSettings["CMSDefaultCultureCode"];
            }
            return Convert.ToString(HttpContext.Current.Session["CMSPreferredCulture"]);
        }


        /// <summary>
        /// Gets user preferred culture if specified, otherwise default culture
        /// </summary>
        public static string GetPreferredContentCultureCode()
        {
            if (GetUserID() == 0)
            {
                return null;
            }

            if (HttpContext.Current.Session["CMSPreferredCulture"] == null)
            {
                // The default culture is stored first and replaced only when the user has a
                // non-blank preference. The same value also goes into a cookie.
                HttpContext.Current.Session["CMSPreferredCulture"] = ConfigurationManager.AppSettings["CMSDefaultCultureCode"] + "";
                HttpContext.Current.Response.Cookies.Add(new HttpCookie("CMSPreferredCulture", ConfigurationManager.AppSettings["CMSDefaultCultureCode"] + ""));

                DataClass User = null;
                TreeProvider treeprovider = GetTreeProvider();

                User = new DataClass("cms.user", GetUserID(), treeprovider.Connection);

                if (Strings.Trim(Convert.ToString(User.GetValue("PreferredContentCultureCode")) + "") != "")
                {
                    HttpContext.Current.Session["CMSPreferredCulture"] = Strings.Trim(Convert.ToString(User.GetValue("PreferredContentCultureCode")) + "");
                    HttpContext.Current.Response.Cookies.Add(new HttpCookie("CMSPreferredCulture", Strings.Trim(Convert.ToString(User.GetValue("PreferredContentCultureCode")) + "")));
                }
            }

            return Convert.ToString(HttpContext.Current.Session["CMSPreferredCulture"]);

        }


        /// <summary>
        /// Gets user preferred UI Culture if specified, otherwise default culture
        /// </summary>
        public static CultureInfo GetPreferredUICulture()
        {

            // Anonymous users always get the configured default culture, or the thread culture
            // when none is configured. This is reset on every call.
            if (GetUserID() == 0)
            {
                if (GetDefaultCulture() == "")
                {
                    // GetDefaultCulture never returns null, so empty text alone means no default
                    // is configured.
                    HttpContext.Current.Session["CMSUserPreferredUICulture"] = Thread.CurrentThread.CurrentCulture;
                }
                else
                {
                    HttpContext.Current.Session["CMSUserPreferredUICulture"] = new CultureInfo(GetDefaultCulture());
                }
            }

            // The user record is read only once per session; after that the cached CultureInfo is
            // used.
            if (HttpContext.Current.Session["CMSUserPreferredUICulture"] == null)
            {
                DataClass User = null;
                TreeProvider treeprovider = GetTreeProvider();

                User = new DataClass("cms.user", GetUserID(), treeprovider.Connection);

                if (Strings.Trim(Convert.ToString(User.GetValue("PreferredUICultureCode")) + "") != "")
                {
                    HttpContext.Current.Session["CMSUserPreferredUICulture"] = new CultureInfo(Strings.Trim(Convert.ToString(User.GetValue("PreferredUICultureCode")) + ""));
                }
                else
                {
                    HttpContext.Current.Session["CMSUserPreferredUICulture"] = Thread.CurrentThread.CurrentCulture;
                }
            }

            // Set current thread culture
            Thread.CurrentThread.CurrentCulture = (CultureInfo)HttpContext.Current.Session["CMSUserPreferredUICulture"];
            Thread.CurrentThread.CurrentUICulture = (CultureInfo)HttpContext.Current.Session["CMSUserPreferredUICulture"];

            return (CultureInfo)HttpContext.Current.Session["CMSUserPreferredUICulture"];
        }


        /// <summary>
        /// Tells if the site is using multilingual support for URLs
        /// </summary>
        public static bool UseMultilingualSupport()
        {
            if (Strings.Trim(Strings.LCase(ConfigurationManager.AppSettings["CMSUseMultilingualSupport"] + "")) == "true")
            {
                return true;
            }
            return false;
        }


        /// <summary>
        /// Gets default culture
        /// </summary>
        public static string GetDefaultCulture()
        {
            return "" + ConfigurationManager.AppSettings["CMSDefaultCultureCode"];
        }


        /// <summary>
        /// Gets parent path from specified path
        /// </summary>
        /// <param name="path">Path</param>
        /// <returns></returns>
        public static string GetParentPath(string path)
        {
            string parentPath = null;
            // Examples: "/a/b" gives "/a", "/a" gives "" and then "/", and "/" stays "/".
            if (path == "/")
            {
                parentPath = "/";
            }
            else
            {
                // A path with no "/" makes LastIndexOf return -1, and Substring then throws.
                parentPath = path.Substring(0, path.LastIndexOf("/"));
            }

            // Root always returns "/"
            if (parentPath == "")
            {
                parentPath = "/";
            }
            return parentPath;
        }


        /// <summary>
        /// Makes sure that all message parts are present.
        /// </summary>
        /// <param name="context">The context to verify</param>
        /// <returns></returns>
        public static void VerifyMessageParts(SoapContext context)
        {
            // The SOAP Body element must be present
            if (context.Envelope.Body == null)
            {
                throw new System.ApplicationException("The message must contain a soap:Body element");
            }

            // The WS-Addressing To element must be present
            if (context.Addressing.To == null || (((To)context.Addressing.To).TargetElement == null))
            {
                throw new System.ApplicationException("The message must contain a wsa:To header");
            }

            // The WS-Addressing Action element must be present
            if (context.Addressing.Action == null || (((Action)context.Addressing.Action).TargetElement == null))
            {
                throw new System.ApplicationException("The message must contain a wsa:Action header");
            }

            // The WS-Addressing MessageID element must be present
            if (context.Addressing.MessageID == null || (((MessageID)context.Addressing.MessageID).TargetElement == null))
            {
                throw new System.ApplicationException("The message must contain a wsa:MessageID header");
            }

            // A Nonce and timestamp are NOT required
        }


        /// <summary>
        /// Returns the signing token.
        /// </summary>
        /// <param name="context">The SOAP context</param>
        /// <returns>The signing token</returns>
        public static SecurityToken GetSigningToken(SoapContext context)
        {
            return context.IdentityToken;
        }


        /// <summary>
        /// Check to make sure that the appropriate portions of the message were signed.
        /// </summary>
        /// <param name="context">The SOAP context to check</param>
        /// <param name="signature">The message signatures</param>
        /// <returns></returns>
        public static bool CheckSignature(SoapContext context, MessageSignature signature)
        {
            // Get the signature options that are present
            SignatureOptions actualProtections = signature.SignatureOptions;

            // The Body, the Action and the To elements must always be signed
            SignatureOptions expectedProtections = SignatureOptions.IncludeSoapBody; // The SOAP Body
            expectedProtections |= SignatureOptions.IncludeAddressingAction; // The Action header
            expectedProtections |= SignatureOptions.IncludeAddressingTo; // The To header

            // Check the Addressing elements.  Any header that is present must be signed
            // the header does NOT need to be present
            if ((context.Addressing.FaultTo != null) && (((EndpointReference)context.Addressing.FaultTo).TargetElement != null))
            {
                expectedProtections |= SignatureOptions.IncludeAddressingFaultTo;
            }

            if ((context.Addressing.From != null) && (((EndpointReference)context.Addressing.From).TargetElement != null))
            {
                expectedProtections |= SignatureOptions.IncludeAddressingFrom;
            }

            if ((context.Addressing.MessageID != null) && (((MessageID)context.Addressing.MessageID).TargetElement != null))
            {
                expectedProtections |= SignatureOptions.IncludeAddressingMessageID;
            }

            if ((context.Addressing.RelatesTo != null) && (((RelatesTo)context.Addressing.RelatesTo).TargetElement != null))
            {
                expectedProtections |= SignatureOptions.IncludeAddressingRelatesTo;
            }

            if ((context.Addressing.ReplyTo != null) && (((EndpointReference)context.Addressing.ReplyTo).TargetElement != null))
            {
                expectedProtections |= SignatureOptions.IncludeAddressingReplyTo;
            }

            // Return True if we got all the expected results
            return ((expectedProtections & actualProtections) == expectedProtections);
        }


        /// <summary>
        /// Returns the signing token.
        /// </summary>
        /// <param name="context">The SOAP context</param>
        /// <returns>The signing token</returns>
        public static SecurityToken GetSigningX509Token(SoapContext context)
        {
            return context.IdentityToken;
        }


        /// <summary>
        /// Returns the security key for the client request
        /// </summary>
        /// <returns>The security token</returns>
        public static X509SecurityToken GetClientX509Token()
        {
            X509SecurityToken token = null;
            X509Store store = null;

            // Client certificates are read from the LocalMachine "My" store.
            store = new X509Store(StoreName.My, StoreLocation.LocalMachine);
            token = RetrieveX509TokenFromStore(store, ConfigurationManager.AppSettings["CMSStagingServiceX509ClientBase64KeyId"]);

            return token;
        }


        /// <summary>
        /// Returns the security key for the server
        /// </summary>
        /// <returns>The security token</returns>
        public static X509SecurityToken GetServerX509Token(bool isClient)
        {
            X509SecurityToken token = null;
            X509Store store = null;

            // Open the certificate store
            if (isClient == true)
            {
                store = new X509Store(StoreName.My, StoreLocation.LocalMachine);
            }
            else
            {
                store = new X509Store(StoreName.My, StoreLocation.LocalMachine);
            }

            token = RetrieveX509TokenFromStore(store, ConfigurationManager.AppSettings["CMSStagingServiceX509ServerBase64KeyId"]);

            return token;
        }


        /// <summary>
        /// Retrieves a certificate from the passed store
        /// </summary>
        /// <param name="store">The store to retrieve the certificate from</param>
        /// <param name="keyIdentifier">The certificate's key identifier</param>
        /// <returns>A security token for the specified certificate</returns>
        private static X509SecurityToken RetrieveX509TokenFromStore(X509Store store, string keyIdentifier)
        {
            X509SecurityToken securityToken = null;
            try
            {
                // Open the store
                store.Open(OpenFlags.ReadOnly);

                X509Certificate2Collection certificateCollection = store.Certificates;

                // Search all certificates for a matching key
                foreach (X509Certificate certificate in certificateCollection)
                {
                    // Compare the subject keys from the certificates
                    if (CompareArray(certificate.GetPublicKey(), Convert.FromBase64String(keyIdentifier)))
                    {
                        // Create a security token and exit the loop
                        securityToken = new X509SecurityToken((X509Certificate2)certificate);
                        break;
                    }
                }
            }
            finally
            {
                // Close the certificate store
                if (store != null)
                {
                    store.Close();
                }
            }

            // Returns null when no certificate matches.
            return securityToken;
        }


        /// <summary>
        /// Compare two byte arrays
        /// </summary>
        /// <param name="array1">Array 1</param>
        /// <param name="array2">Array 2</param>
        /// <returns>True if the byte arrays are the same</returns>
        public static bool CompareArray(byte[] array1, byte[] array2)
        {
            // Check to make sure the arrays aren't null and that they're the same length
            if ((array1 != null) && (array2 != null) && (array1.Length == array2.Length))
            {
                // Compare the array elements
                for (int idx = (array1.Length - 1); idx > -1; idx--)
                {
                    if (array1[idx] != array2[idx])
                    {
                        return false;
                    }
                }

                return true;
            }
            else
            {
                if ((array1 == null) && (array2 == null))
                {
                    return true;
                }
            }

            return false;
        }


        /// <summary>
        /// Removes culture code from alias path
        /// </summary>
        /// <param name="aliasPath">Alias path</param>
        public static string RemoveCultureFromAliasPath(string aliasPath)
        {
            if (UseMultilingualSupport())
            {
                // The first path segment is taken as the culture. Example: "/en-US/home" becomes
                // "/home".
                return aliasPath.Substring(aliasPath.Split('/')[1].Length + 1);
            }
            return aliasPath;
        }


        /// <summary>
        /// Returns the virtual path of the web application.
        /// </summary>
        public static string GetWebApplicationVirtualPath()
        {
            if (((ConfigurationManager.AppSettings["CMSWebApplicationVirtualPath"] == null) || (ConfigurationManager.AppSettings["CMSWebApplicationVirtualPath"] == "")))
            {
                // The default "~/." maps to the application root.
                return "~/.";
            }
            else
            {
                return ConfigurationManager.AppSettings["CMSWebApplicationVirtualPath"];
            }
        }


        /// <summary>
        /// Returns the path under which the attachments are stored.
        /// </summary>
        public static string GetAttachmentBaseDiskPath()
        {
            // Attachment folder is specified
            if ((ConfigurationManager.AppSettings["CMSAttachmentsFolder"] != null) && (ConfigurationManager.AppSettings["CMSAttachmentsFolder"] != ""))
            {
                // Check if path is relative
                if (ConfigurationManager.AppSettings["CMSAttachmentsFolder"].StartsWith("/"))
                {
                    return HttpContext.Current.Server.MapPath(ConfigurationManager.AppSettings["CMSAttachmentsFolder"]);
                }
                else
                {
                    return ConfigurationManager.AppSettings["CMSAttachmentsFolder"];
                }
            }

            // Files folder not specified, use application path as default
            if (GetWebApplicationVirtualPath() != "")
            {
                return HttpContext.Current.Server.MapPath(GetWebApplicationVirtualPath());
            }
            else
            {
                return HttpContext.Current.Server.MapPath("~/.");
            }
        }


        /// <summary>
        /// Returns the path of the specified page under which the files are stored.
        /// </summary>
        /// <param name="aliasPath">Page alias path</param>
        public static string GetFileFolderPath(string aliasPath)
        {
            string diskPath = "";

            aliasPath = RemoveCultureFromAliasPath(aliasPath);

            // External files
            if (aliasPath.ToLower().StartsWith("/files"))
            {
                // Files folder is specified
                if ((ConfigurationManager.AppSettings["CMSFilesFolder"] != null) && (ConfigurationManager.AppSettings["CMSFilesFolder"] != ""))
                {
                    diskPath = HttpContext.Current.Server.MapPath(ConfigurationManager.AppSettings["CMSFilesFolder"]);
                }
                // Files folder not specified, use application path as default
                else
                {
                    diskPath = HttpContext.Current.Server.MapPath("~/files");
                }

                // "/files" is stripped so the rest of the path sits under the files folder.
                // Example: "/files/a/b.txt" becomes "/a/b.txt".
                aliasPath = aliasPath.Substring("/files".Length);
            }
            // Attachments
            else
            {
                diskPath = GetAttachmentBaseDiskPath();
            }

            // Remove slash from the end of code
            if (diskPath.EndsWith("\\"))
            {
                diskPath = diskPath.Substring(0, diskPath.Length - 1);
            }

            string baseDiskPath = diskPath;

            // Remove file name from path
            string[] tempPath = aliasPath.Split('/');
            // The last segment is dropped as the file name. Example: "/a/b.txt" becomes "/a/", and
            // the trailing slash is removed next.
            aliasPath = aliasPath.Substring(0, aliasPath.Length - tempPath[tempPath.Length - 1].Length);

            // Remove slash from the end of code
            if (aliasPath.EndsWith("/"))
            {
                aliasPath = aliasPath.Substring(0, aliasPath.Length - 1);
            }

            diskPath += aliasPath.Replace('/', '\\');

            // The resolved path must stay inside the base folder, so ".." segments cannot reach
            // outside it.
            if (!IsPathInside(diskPath, baseDiskPath))
            {
                throw new ArgumentException("The alias path points outside of the files folder.", "aliasPath");
            }

            return diskPath;
        }


        /// <summary>
        /// Returns true if the path resolves to the base folder or to a location under it.
        /// </summary>
        private static bool IsPathInside(string path, string basePath)
        {
            try
            {
                // Full paths collapse ".." and trailing slashes. Adding "\\" before the prefix
                // test keeps "C:\\files2" from counting as inside "C:\\files".
                string fullBase = System.IO.Path.GetFullPath(basePath).TrimEnd('\\');
                string fullPath = System.IO.Path.GetFullPath(path).TrimEnd('\\');
                return fullPath.Equals(fullBase, StringComparison.OrdinalIgnoreCase) || fullPath.StartsWith(fullBase + "\\", StringComparison.OrdinalIgnoreCase);
            }
            catch (Exception)
            {
                // A path that cannot be resolved counts as outside.
                return false;
            }
        }


        /// <summary>
        /// Returns true if the site is using friendly URLs for the specified site path.
        /// </summary>
        /// <param name="aliasPath">Page alias path</param>
        public static bool IsUsingFriendlyURLs(string aliasPath)
        {
            TreeProvider tr = GetTreeProvider();
            TreeNode node = tr.SelectSingleNode(aliasPath, TreePathTypeEnum.Page);

            // Node not found
            if (node == null)
            {
                return false;
            }

            // Check if friendly urls settings specify it

            if (MetadataProvider.GetSettingsValue(node.ClassName, "SupportFriendlyURLs") == "true")
            {
                return true;
            }

            return false;
        }


        /// <summary>
        /// Checks if path "path" exists, if not it creates it under attachments folder
        /// </summary>
        public static void EnsureDiskPath(string path, string startingPath)
        {
            DirectoryHelper.EnsureDiskPath(path, startingPath);
        }


        /// <summary>
        /// Returns true if the application should create / move directories under web root (used worldwide).
        /// </summary>
        public static bool GenerateFriendlyUrlFiles()
        {
            // Files are generated unless the setting is exactly "false", ignoring case and
            // whitespace.
            if ((ConfigurationManager.AppSettings["CMSGenerateFriendlyUrlFiles"] != null) && (ConfigurationManager.AppSettings["CMSGenerateFriendlyUrlFiles"].Trim().ToLower() == "false"))
            {
                return false;
            }
            return true;
        }


        /// <summary>
        /// If site runs in Friendly URL mode this creates physical folder 'newAliasPath' and copies all content (subdirectories, respectively) from folder 'oldAliasPath' and creates default.aspx in 'newAliasPath' folder.
        /// <br />It also moves attachments (if exist) and all the stuff under the 'oldAliasPath'.
        /// </summary>
        public static void EnsureFriendlyURL(string newAliasPath)
        {
            EnsureFriendlyURL(newAliasPath, "");
        }


        /// <summary>
        /// If site runs in Friendly URL mode this creates physical folder "newAliasPath" and copies all content (subdirectories, respectively) from folder "oldAliasPath" and creates default.aspx in "newAliasPath" folder.
        /// <br />It also moves attachments (if exist) and all the stuff under the "oldAliasPath".
        /// </summary>
        public static void EnsureFriendlyURL(string newAliasPath, string oldAliasPath)
        {
            // The untouched arguments are kept because GetFileFolderPath strips the culture
            // itself.
            string argnewAliasPath = newAliasPath;
            string argoldAliasPath = oldAliasPath;
            if ((oldAliasPath == null))
            {
                oldAliasPath = "";
            }

            if (!IsUsingFriendlyURLs(newAliasPath))
            {
                return;
            }

            // Remove culture from the path
            if (UseMultilingualSupport() && (newAliasPath.Split('/').Length > 2))
            {
                newAliasPath = RemoveCultureFromAliasPath(newAliasPath);
                if (oldAliasPath.Split('/').Length > 2)
                {
                    oldAliasPath = RemoveCultureFromAliasPath(oldAliasPath);
                }
            }

            // If called from UpdateCMSTree, 'oldAliasPath' parameter is set
            if ((oldAliasPath + "") != "")
            {
                // Define old & new path - both with attachments and under ~/*
                string oldDiskPath = HttpContext.Current.Server.MapPath(GetWebApplicationVirtualPath()) + Strings.Replace(oldAliasPath, "/", "\\", 1, -1, CompareMethod.Binary);
                string newDiskPath = HttpContext.Current.Server.MapPath(GetWebApplicationVirtualPath()) + Strings.Replace(newAliasPath, "/", "\\", 1, -1, CompareMethod.Binary);

                // If either path would resolve outside the application root, nothing is moved.
                if (!IsPathInside(oldDiskPath, HttpContext.Current.Server.MapPath(GetWebApplicationVirtualPath())) || !IsPathInside(newDiskPath, HttpContext.Current.Server.MapPath(GetWebApplicationVirtualPath())))
                {
                    return;
                }

                // Make sure old path exists under ~/* path
                if (System.IO.Directory.Exists(oldDiskPath))
                {
                    // Ensure the newDiskPath
                    EnsureDiskPath(newDiskPath, HttpContext.Current.Server.MapPath(GetWebApplicationVirtualPath()));

                    if (oldDiskPath != newDiskPath)
                    {
                        // Move the old path to the new path (under ~/*)
                        try
                        {
                            // If the move fails, the folder is copied instead, and the old folder
                            // stays in place.
                            DirectoryHelper.MoveDirectory(oldDiskPath, newDiskPath);
                        }
                        catch (Exception)
                        {
                            // If unable to move, copy files directly
                            DirectoryHelper.CopyDirectory(oldDiskPath, newDiskPath);
                        }
                    }
                }
                else
                {
                    // With no old folder on disk, the new one is created as if there were no
                    // rename. The file step below then runs again.
                    EnsureFriendlyURL(argnewAliasPath);
                }

                // Make sure old path exists under ~/Files/* path
                if (System.IO.Directory.Exists(GetFileFolderPath(argoldAliasPath + "/NOTHING")))
                {
                    // Ensure the newDiskPath
                    EnsureDiskPath(GetFileFolderPath(argnewAliasPath + "/NOTHING"), HttpContext.Current.Server.MapPath(GetWebApplicationVirtualPath()));

                    if (oldAliasPath != newAliasPath)
                    {
                        // Move the old path to the new path (under ~/Files/*)
                        try
                        {
                            DirectoryHelper.MoveDirectory(GetFileFolderPath(argoldAliasPath + "/NOTHING"), GetFileFolderPath(argnewAliasPath + "/NOTHING"));
                        }
                        catch (Exception)
                        {
                            // If unable to move, copy files directly
                            DirectoryHelper.CopyDirectory(GetFileFolderPath(argoldAliasPath + "/NOTHING"), GetFileFolderPath(argnewAliasPath + "/NOTHING"));
                        }
                    }
                }
            }

            if (!GenerateFriendlyUrlFiles())
            {
                return;
            }

            // Create file default.aspx in newAliasPath
            try
            {
                string filePath = HttpContext.Current.Server.MapPath(GetWebApplicationVirtualPath()) + Strings.Replace(newAliasPath, "/", "\\", 1, -1, CompareMethod.Binary) + "\\default.aspx";
                if (!IsPathInside(filePath, HttpContext.Current.Server.MapPath(GetWebApplicationVirtualPath())))
                {
                    return;
                }
                EnsureDiskPath(filePath, HttpContext.Current.Server.MapPath(GetWebApplicationVirtualPath()));

                // An existing default.aspx is never overwritten. Errors during creation are
                // swallowed.
                if (!System.IO.File.Exists(filePath))
                {
                    System.IO.StreamWriter writer = System.IO.File.CreateText(filePath);
                    writer.WriteLine("This is an empty ASPX file. It's used by the URL rewriting engine. Please do not remove it.");
                    writer.Flush();
                    writer.Close();
                }
            }
            catch
            {
            }
        }


        /// <summary>
        /// If site runs in Friendly URL mode this deletes folder "aliasPath" AND ALL THE CONTENT under the "~/" path. This function is used by Staging module only.
        /// </summary>
        /// <param name="aliasPath">Alias path of Friendly URL to be deleted</param>
        public static void DeleteFriendlyURL(string aliasPath)
        {
            // Remove culture from the path
            if (UseMultilingualSupport() && (aliasPath.Split('/').Length > 2))
            {
                // Pages in a non-default culture share the physical folders, so deleting one of
                // them leaves the disk untouched.
                if (Strings.Trim(Strings.LCase(aliasPath.Split('/')[1] + "")) != Strings.Trim(Strings.LCase(ConfigurationManager.AppSettings["CMSDefaultCultureCode"] + "")))
                {
                    // If this node is another than default culture no need to delete physical files.
                    return;
                }
                else
                {
                    aliasPath = RemoveCultureFromAliasPath(aliasPath);
                }
            }

            string diskPath = HttpContext.Current.Server.MapPath(GetWebApplicationVirtualPath()) + Strings.Replace(aliasPath, "/", "\\", 1, -1, CompareMethod.Binary);

            // Delete the web application directory
            if (IsPathInside(diskPath, HttpContext.Current.Server.MapPath(GetWebApplicationVirtualPath())) && System.IO.Directory.Exists(diskPath))
            {
                try
                {
                    System.IO.Directory.Delete(diskPath, true);
                }
                catch
                {
                }
            }

            // Delete the attachments directory
            string attachmentDiskPath = GetAttachmentBaseDiskPath() + Strings.Replace(aliasPath, "/", "\\", 1, -1, CompareMethod.Binary);
            // The attachment folder is deleted only if it stays inside the attachment base. Delete
            // errors are ignored.
            if (IsPathInside(attachmentDiskPath, GetAttachmentBaseDiskPath()) && System.IO.Directory.Exists(attachmentDiskPath))
            {
                try
                {
                    System.IO.Directory.Delete(attachmentDiskPath, true);
                }
                catch
                {
                }
            }
        }
    }
}
