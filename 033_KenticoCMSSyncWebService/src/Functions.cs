using System;
using System.Configuration;
using System.Data;
using System.Data.SqlClient;
using System.Web;
using System.Web.Caching;
using System.Web.Security;

using Microsoft.VisualBasic;
using System.Globalization;
using System.Threading;
using System.IO;
using System.Web.Util;

using Kentico.CMS.DataEngine;
using Kentico.CMS.TreeEngine;
using System.Xml.Serialization;
using Microsoft.Web.Services2;
using Microsoft.Web.Services2.Security;
using Microsoft.Web.Services2.Security.Tokens;
using Microsoft.Web.Services2.Security.X509;
using Kentico.CMS.MetadataEngine;
using Kentico.DirectoryUtilities;

namespace Kentico.CMS.SyncWebService
{
	/// <summary>
	/// Common helper functions of the service.
	/// </summary>
	public class Functions
	{
		/// <summary>
		/// Gets the connection string.
		/// </summary>
		/// <returns>Returns the connection string</returns>
		public static string GetConnectionString()
        {
			return ConfigurationSettings.AppSettings["CMSConnectionString"];
		}

		/// <summary>
        /// Get the tree provider.
		/// </summary>
        /// <returns>TreeProvider</returns>
        public static TreeProvider GetTreeProvider()
        {
            TreeProvider newTreeProvider = new TreeProvider();

            // The connection string comes straight from the CMSConnectionString app setting and is
            // not checked here; an absent setting leaves it null.
            newTreeProvider.Connection.ConnectionString = GetConnectionString();
            // Nodes are selected only in the requested culture, with no fallback to the default
            // culture.
            newTreeProvider.CombineWithDefaultCulture = false;
            // The user ID is resolved per call from the session, so 0 is used outside a request or
            // for an unknown user.
            newTreeProvider.UserID = GetUserID();

            return newTreeProvider;
        }

        /// <summary>
		/// Returns the current user's ID.
		/// </summary>
		/// <returns>Returns the user's identifier.</returns>
        public static int GetUserID()
        {
            bool automaticallyAuthenticateUserFromIdentity = true;
            // Outside a web request, or without session state or a principal, the caller is
            // treated as anonymous with ID 0.
            if (HttpContext.Current == null || HttpContext.Current.Session == null || HttpContext.Current.User == null )
            {
                return 0;
            }
            else
            {
                // The non-short-circuit & evaluates both sides, so User.Identity is always read
                // here; the lookup runs only once per session, after which the cached CMSUserID is
                // used.
                if (HttpContext.Current.Session["CMSUserID"] == null & HttpContext.Current.User.Identity.IsAuthenticated == automaticallyAuthenticateUserFromIdentity)
                {
                    SetCurrentUserID(HttpContext.Current.User.Identity.Name);
                }

                if (HttpContext.Current.Session["CMSUserID"] == null)
                {
                    return 0;
                }
                else
                {
                    // The stored value is the raw UserID column value from the query and is
                    // converted on every read.
                    return Convert.ToInt32(HttpContext.Current.Session["CMSUserID"]);
                }
            }
        }

        /// <summary>
        /// Sets the user session's CMSUserID value
        /// </summary>
        /// <param name="userName">User name</param>
        public static void SetCurrentUserID(string userName)
        {
            // Appending "" turns a null name into an empty string, so both null and empty names
            // leave the session untouched.
            if ((userName+"") == "")
            {
                return;
            }

            GeneralConnection generalConnection = new GeneralConnection(GetConnectionString());

            object[,] parameters = new object[1, 3];
            DataSet user = null;

            // Get the userID
            parameters[0, 0] = "@UserName";
            parameters[0, 1] = userName;
            user = generalConnection.ExecuteQuery("CMS.User.selectbyusername", parameters);
            // When no user matches the name, nothing is stored and the culture setup below is
            // skipped, so GetUserID keeps returning 0.
            if (user.Tables[0].Rows.Count > 0)
            {
                // Storing the ID before the culture calls matters: both of them call GetUserID and
                // return early when it is still 0.
                HttpContext.Current.Session["CMSUserID"] = user.Tables[0].Rows[0]["UserID"];
            }
            else
            {
                return;
            }

            // Set preferred UI culture
            HttpContext.Current.Session.Remove("CMSUserPreferredUICulture");
            GetPreferredUICulture();

            // Test, if is set the culture in users table, if not, set it!
            GetPreferredContentCultureCode();
        }

        
        /// <summary>
        /// Returns the preferred CultureCode's two letter string.
        /// </summary>
        /// <returns>Returns user's preferred culture or the default site culture when the user's culture is not set.</returns>
        public static string GetPreferredCulture()
        {
            // Unlike GetPreferredContentCultureCode, this never reads the user record; it only
            // falls back to the configured default culture.
            if (HttpContext.Current.Session["CMSPreferredCulture"] == null)
            {
                HttpContext.Current.Session["CMSPreferredCulture"] = ConfigurationSettings.AppSettings["CMSDefaultCultureCode"];
            }
            return Convert.ToString(HttpContext.Current.Session["CMSPreferredCulture"]);
        }

        /// <summary>
        /// Returns the preferred CultureCode.
        /// </summary>
        /// <returns>Returns user's preferred content culture code or the default site culture when the user's culture is not set.</returns>
        public static string GetPreferredContentCultureCode()
        {
            // Return null if user is not logged
            int userID = GetUserID();
            // Without a signed-in user no session value or cookie is written, so a later sign-in
            // still loads the user's own culture.
            if (userID == 0)
            {
                return null;
            }

            // Set culture flag
            if (HttpContext.Current.Session["CMSPreferredCulture"] == null)
            {
                // The default culture is stored first so that a user record with an empty
                // PreferredContentCultureCode still leaves a value in the session and cookie.
                HttpContext.Current.Session["CMSPreferredCulture"] = ConfigurationSettings.AppSettings["CMSDefaultCultureCode"] + "";
                
                HttpContext.Current.Response.Cookies.Add(new HttpCookie("CMSPreferredCulture", ConfigurationSettings.AppSettings["CMSDefaultCultureCode"] + ""));
                DataClass userObj = null;
                TreeProvider tp = GetTreeProvider();
                userObj = new DataClass("cms.user", GetUserID(), tp.Connection);
                // The column value is trimmed and null-safe; a whitespace-only culture code counts
                // as unset.
                if (Strings.Trim(Convert.ToString(userObj.GetValue("PreferredContentCultureCode")) + "") != "")
                {
                    HttpContext.Current.Session["CMSPreferredCulture"] = Strings.Trim(Convert.ToString(userObj.GetValue("PreferredContentCultureCode")) + "");
                    HttpContext.Current.Response.Cookies.Add(new HttpCookie("CMSPreferredCulture", Strings.Trim(Convert.ToString(userObj.GetValue("PreferredContentCultureCode")) + "")));
                }
            }

            return Convert.ToString(HttpContext.Current.Session["CMSPreferredCulture"]);
        }

        /// <summary>
        /// Returns the preferred UI culture info.
        /// </summary>
        public static CultureInfo GetPreferredUICulture()
        {
            // if user is NOT logged, return system culture
            int userID = GetUserID();
            if (userID == 0)
            {
                // For an anonymous caller the session value is overwritten on every call, so the
                // block below never loads a user record for ID 0.
                if (GetDefaultCulture() == "")
                {
                    HttpContext.Current.Session["CMSUserPreferredUICulture"] = Thread.CurrentThread.CurrentCulture;
                }
                else
                {
                    // The CMSDefaultCultureCode setting must be a culture name accepted by
                    // CultureInfo, or this throws.
                    HttpContext.Current.Session["CMSUserPreferredUICulture"] = new CultureInfo(GetDefaultCulture());
                }
            }

            // Set UI Culture
            if (HttpContext.Current.Session["CMSUserPreferredUICulture"] == null)
            {
                DataClass userObj = null;
                TreeProvider tp = GetTreeProvider();
                userObj = new DataClass("cms.user", GetUserID(), tp.Connection);

                if (Strings.Trim(Convert.ToString(userObj.GetValue("PreferredUICultureCode")) + "") != "")
                {
                    HttpContext.Current.Session["CMSUserPreferredUICulture"] = new CultureInfo(Strings.Trim(Convert.ToString(userObj.GetValue("PreferredUICultureCode")) + ""));
                }
                else
                {
                    HttpContext.Current.Session["CMSUserPreferredUICulture"] = Thread.CurrentThread.CurrentCulture;
                }
            }

            // Both the formatting culture and the UI culture of the request thread are switched,
            // which affects number and date formatting for the rest of the request.
            Thread.CurrentThread.CurrentCulture = (CultureInfo)HttpContext.Current.Session["CMSUserPreferredUICulture"];
            Thread.CurrentThread.CurrentUICulture = (CultureInfo)HttpContext.Current.Session["CMSUserPreferredUICulture"];

            return (CultureInfo)HttpContext.Current.Session["CMSUserPreferredUICulture"];
        }

        /// <summary>
		/// Returns true if the multilingual support is enabled.
		/// </summary>
        public static bool UseMultilingualSupport()
        {
            // Only the case-insensitive text "true", ignoring surrounding spaces, turns the
            // feature on; a missing setting counts as off.
            if (Strings.Trim(Strings.LCase(Convert.ToString(ConfigurationSettings.AppSettings["CMSUseMultilingualSupport"]) + "")) == "true")
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Gets the default culture.
        /// </summary>
        public static string GetDefaultCulture()
        {
            // A missing setting yields "" rather than null, which GetPreferredUICulture relies on
            // when it compares against "".
            return ConfigurationSettings.AppSettings["CMSDefaultCultureCode"] + "";
        }


		/// <summary>
		/// Returns the parent node's aliasPath (for supplied path).
		/// </summary>
		/// <param name="path">AliasPath to extract parent path from (e.g. /ParentPath/CurrentPath)</param>
        public static string GetParentPath(string path)
        {
            string parentPath = null;
            if (path == "/")
            {
                parentPath = "/";
            }
            else
            {
                // For "/A/B" the parent is "/A"; for "/A" the substring is empty and is turned
                // into "/" below. A path with no slash makes LastIndexOf return -1 and Substring
                // throw.
                parentPath = path.Substring(0, path.LastIndexOf("/"));
            }

            if (parentPath == "")
            {
                parentPath = "/";
            }

            return parentPath;
        }


	    /// <summary>
	    /// Verifies that a soap message contains all the elements needed for wsa:Addressing
	    /// </summary>
        public static void VerifyMessageParts(SoapContext context)
        {
            // Each check throws so that a message missing a required header is rejected before its
            // signature is examined.
            if ((context.Envelope.Body == null))
            {
                throw new System.ApplicationException("The message must contain a soap:Body element");
            }
            if (context.Addressing.To == null || context.Addressing.To.TargetElement == null)
            {
                throw new System.ApplicationException("The message must contain a wsa:To header");
            }
            if (context.Addressing.Action == null || context.Addressing.Action.TargetElement == null)
            {
                throw new System.ApplicationException("The message must contain a wsa:Action header");
            }
            if (context.Addressing.MessageID == null || context.Addressing.MessageID.TargetElement == null)
            {
                throw new System.ApplicationException("The message must contain a wsa:MessageID header");
            }
            if ((context.Security.Timestamp == null))
            {
                throw new System.ApplicationException("The message must contain a wsu:Timestamp header");
            }
        }


        // Get the token that was used to sign the request.
        // We'll use this token as the security credentials to authorize the request.
        public static SecurityToken GetSigningToken(SoapContext context)
        {
            MessageSignature tempSignature = null;
            // The first signature that covers every required part is accepted; signatures that
            // cover less are skipped rather than rejected.
            foreach (ISecurityElement element in context.Security.Elements)
            {
                tempSignature = element as MessageSignature;
                if (tempSignature != null && CheckSignature(context, tempSignature))
                    return tempSignature.SigningToken;
            }
            // Null means no acceptable signature was found, and the caller has to treat it as
            // unauthorized.
            return null;
        }


        // Inspect the signed parts in the request to see if key message parts are signed.
        public static bool CheckSignature(SoapContext context, MessageSignature signature)
        {
            SignatureOptions actualOptions = signature.SignatureOptions;

            // What parts of the SOAP message must be signed in order for this to succeed...
            SignatureOptions requiredOptions = SignatureOptions.IncludeSoapBody;
            // The timestamp has to be signed only when it is present; VerifyMessageParts is what
            // makes it mandatory.
            if (context.Security != null && context.Security.Timestamp != null)
            {
                requiredOptions |= SignatureOptions.IncludeTimestamp;
            }

            // Action and To must always be signed, whether or not the headers are present.
            requiredOptions |= SignatureOptions.IncludeAction;

            requiredOptions |= SignatureOptions.IncludeTo;

            // Only addressing headers that exist are required to be signed...
            if (context.Addressing.FaultTo != null && context.Addressing.FaultTo.TargetElement != null)
            {
                requiredOptions |= SignatureOptions.IncludeFaultTo;
            }
            if (context.Addressing.From != null && context.Addressing.From.TargetElement != null)
            {
                requiredOptions |= SignatureOptions.IncludeFrom;
            }
            if (context.Addressing.MessageID != null && context.Addressing.MessageID.TargetElement != null)
            {
                requiredOptions |= SignatureOptions.IncludeMessageId;
            }
            if (context.Addressing.RelatesTo != null && context.Addressing.RelatesTo.TargetElement != null)
            {
                requiredOptions |= SignatureOptions.IncludeRelatesTo;
            }


            // Each optional addressing header adds a requirement only when it is present in the
            // message.
            if (context.Addressing.ReplyTo != null && context.Addressing.ReplyTo.TargetElement != null)
            {
                requiredOptions |= SignatureOptions.IncludeReplyTo;
            }
            // Check that actual options is a superset of required options...
            SignatureOptions matchedOptions = requiredOptions & actualOptions;
            // Required bits that are missing from the signature are cleared by the AND, so
            // equality holds only when the actual options are a superset. For example, required
            // Body|To with actual Body|To|From passes, while actual Body alone fails.
            return matchedOptions == requiredOptions;
        }

       
        /// <summary>
        /// Gets the signing token of the x509 type
        /// </summary>
        /// <param name="context">Soap context to find the token in</param>
        /// <returns>X509 security token</returns>
        public static SecurityToken GetSigningX509Token(SoapContext context)
        {
            MessageSignature tempSignature = null;
            foreach (ISecurityElement element in context.Security.Elements)
            {
                tempSignature = element as MessageSignature;
                if (tempSignature != null && CheckSignature(context, tempSignature))
                    return tempSignature.SigningToken;
            }
            return null;
        }

        /// <summary>
        /// Gets the client X509 token
        /// </summary>
        public static X509SecurityToken GetClientX509Token()
        {
            X509SecurityToken token = null;

            // The client's own certificate, with its private key, is looked up in the local
            // machine's personal store.
            X509CertificateStore store = X509CertificateStore.LocalMachineStore("My");
            token = RetrieveX509TokenFromStore(store, ConfigurationSettings.AppSettings["CMSStagingServiceX509ClientBase64KeyId"]);

            return token;
        }

        /// <summary>
        /// Gets the server's X509 token
        /// </summary>
        /// <param name="isClient">True if caller is the client, false if the calller is the server requesting its token</param>
        public static X509SecurityToken GetServerX509Token(bool isClient)
        {
            X509SecurityToken token = null;

            X509CertificateStore store = null;
            if (isClient)
            {
                // A client only needs the server's public certificate, which it looks up in the
                // current user's address book; the server looks up its own certificate with its
                // private key in the machine store.
                store = X509CertificateStore.CurrentUserStore("AddressBook");
            }
            else
            {
                store = X509CertificateStore.LocalMachineStore("My");
            }

            token = RetrieveX509TokenFromStore(store, ConfigurationSettings.AppSettings["CMSStagingServiceX509ServerBase64KeyId"]);
            return token;
        }

        /// <summary>
        /// Loads the token from store
        /// </summary>
        /// <param name="store">Token location</param>
        /// <param name="keyIdentifier">Token value</param>
        private static X509SecurityToken RetrieveX509TokenFromStore(X509CertificateStore store, string keyIdentifier)
        {
            X509SecurityToken token = null;

            // Read-Only access for certificates
            try
            {
                // When the store cannot be opened, null is returned rather than throwing.
                if (store.OpenRead())
                {
                    // The key ID setting must be valid Base64; a null setting or bad Base64
                    // throws, and the store is still closed by the finally block.
                    X509CertificateCollection certColl = store.FindCertificateByKeyIdentifier(Convert.FromBase64String(keyIdentifier));
                    if (certColl.Count > 0)
                    {
                        // Only the first matching certificate is used when more than one has the
                        // same key identifier.
                        token = new X509SecurityToken(certColl[0]);
                    }
                }
            }
            finally
            {
                if (store != null)
                {
                    store.Close();
                }
            }

            return token;
        }

        /// <summary>
        /// Compares byte arrays.
        /// </summary>
        /// <param name="a1">Array 1</param>
        /// <param name="a2">Array 2</param>
        public static bool CompareArray(byte[] a1, byte[] a2)
        {
            // Two null arrays count as equal, while one null array never equals a non-null one.
            if (a1 != null && a2 != null)
            {
                if (a1.Length == a2.Length)
                {
                    for (int i = a1.Length - 1; i > -1; i--)
                    {
                        if (a1[i] != a2[i])
                        {
                            return false;
                        }
                    }
                    return true;
                }
            }
            else if (a1 == null && a2 == null)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Reoves the culture part from the aliaspath.
        /// </summary>
        /// <param name="aliasPath">Alias path</param>
        public static string RemoveCultureFromAliasPath(string aliasPath)
        {
            if (UseMultilingualSupport())
            {
                // The first segment is taken as the culture, so "/en-US/Home" becomes "/Home". A
                // path with fewer than two segments makes the index [1] throw.
                return aliasPath.Substring(aliasPath.Split('/')[1].Length + 1);
            }
            else
            {
                return aliasPath;
            }
        }

        /// <summary>
        /// Returns the current web application virtual path
        /// </summary>
        public static string GetWebApplicationVirtualPath()
        {
            if ( ConfigurationSettings.AppSettings["CMSWebApplicationVirtualPath"] == null || ConfigurationSettings.AppSettings["CMSWebApplicationVirtualPath"] == "" ) 
            {
                // "~/." maps to the application root when it is passed to MapPath.
                return "~/.";
            }
            else 
            {
                string webApplicationPath = ConfigurationSettings.AppSettings["CMSWebApplicationVirtualPath"];
                return webApplicationPath;
            }
        }

        /// <summary>
        /// Adds the startup web application path to supplied path.
        /// </summary>
        /// <param name="path">Path to which to add the web path</param>
        public static string AddWebApplicationPath(string path)
        {
            // The path should always start with /
            if (!path.StartsWith("/"))
            {
                // A leading slash is added so that joining with the application path never merges
                // two segment names.
                path = "/" + path;
            }
            // We need to remove trailing / from the app path
            string webAppPath = GetWebApplicationVirtualPath().TrimEnd('/');
            if (webAppPath == "")
            {
                return path;
            }
            return webAppPath + path;
        }

        /// <summary>
        /// Returns the disk based path to the Attachments folder
        /// </summary>
        public static string GetAttachmentBaseDiskPath()
        {
            // If attachment folder location specified, use it instead of relative path from the current application
            if (ConfigurationSettings.AppSettings["CMSAttachmentsFolder"] != null && ConfigurationSettings.AppSettings["CMSAttachmentsFolder"] != "")
            {
                // A value starting with "/" is treated as a virtual path and mapped; any other
                // value is taken to be a physical disk path already.
                if (ConfigurationSettings.AppSettings["CMSAttachmentsFolder"].StartsWith("/"))
                {
                    return HttpContext.Current.Server.MapPath(ConfigurationSettings.AppSettings["CMSAttachmentsFolder"]);
                }
                return ConfigurationSettings.AppSettings["CMSAttachmentsFolder"];
            }
            else if (GetWebApplicationVirtualPath() != "")
            {
                return HttpContext.Current.Server.MapPath(GetWebApplicationVirtualPath());
            }
            return HttpContext.Current.Server.MapPath("~/.");
        }

        /// <summary>
        /// Returns the disk path for supplied virtual path whereever it is located.
        /// </summary>
        /// <param name="aliasPath">Alias path of the document</param>
        public static string GetFileFolderPath(string aliasPath)
        {
            string path = "";

            // Remove culture version
            aliasPath = RemoveCultureFromAliasPath(aliasPath);

            // Start with relative Files folder
            if (aliasPath.ToLower().StartsWith("/files"))
            {
                // Rewrite folder has been changed
                if (ConfigurationSettings.AppSettings["CMSFilesFolder"] != null && ConfigurationSettings.AppSettings["CMSFilesFolder"] != "")
                {
                    path = HttpContext.Current.Server.MapPath(ConfigurationSettings.AppSettings["CMSFilesFolder"]);
                }
                else
                {
                    path = HttpContext.Current.Server.MapPath("~/files");
                }
                // With "/files" removed, "/files/a/b.jpg" continues as "/a/b.jpg", relative to the
                // files folder.
                aliasPath = aliasPath.Substring("/files".Length);
            }
            else
            {
                // Get startup folder path
                path = GetAttachmentBaseDiskPath();
            }

            // Trim slashes
            if (path.EndsWith("\\"))
            {
                path = path.Substring(0, path.Length - 1);
            }

            // Remove filename from path
            string[] pathSections = aliasPath.Split('/');
            // The last segment is dropped as the file name. For example "/a/b/x.gif" becomes
            // "/a/b/" and then "/a/b", giving path + "\a\b".
            aliasPath = aliasPath.Substring(0, aliasPath.Length - pathSections[pathSections.Length - 1].Length);

            // Trim end slashes
            if (aliasPath.EndsWith("/"))
            {
                aliasPath = aliasPath.Substring(0, aliasPath.Length - 1);
            }

            // Build path
            path += aliasPath.Replace('/', '\\');

            return path;
        }

        /// <summary>
        /// Checks whether the document is using friendly URL
        /// </summary>
        /// <param name="aliasPath">Document alias path</param>
        public static bool IsUsingFriendlyURLs(string aliasPath)
        {
            TreeProvider tp = GetTreeProvider();
			
            TreeNode tn = tp.SelectSingleNode(aliasPath, TreePathTypeEnum.Page);
            if (tn == null)
            {
                return false;
            }

            // Friendly URLs are a per-class setting, and the comparison is case-sensitive against
            // "true".
            if (MetadataProvider.GetSettingsValue(tn.ClassName, "SupportFriendlyURLs") == "true")
            {
                return true;
            }
            return false;
        }


        /// <summary>
        /// Ensures that the path exists, creates the missing folders. 
        /// </summary>
        /// <param name="path">Folder path</param>
        /// <param name="startingPath">Starting folder path</param>
        public static void EnsureDiskPath(string path, string startingPath)
        {
            DirectoryHelper.EnsureDiskPath(path, startingPath);
        }
        
		/// <summary>
		/// Returns false if the generation of friendly url files is switched off.
		/// </summary>
        public static bool GenerateFriendlyUrlFiles()
        {
            // CMSGenerateFriendlyUrlFiles = True for Friendly URL names
            if (ConfigurationSettings.AppSettings["CMSGenerateFriendlyUrlFiles"] != null && ConfigurationSettings.AppSettings["CMSGenerateFriendlyUrlFiles"].Trim().ToLower() == "false")
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Ensures friendly url files (directory, default.aspx file)
        /// </summary>
        /// <param name="newAliasPath">AliasPath of the new location for the document.</param>
        public static void EnsureFriendlyURL(string newAliasPath)
        {
            // With an empty old path no folder is renamed; only the new placeholder is created.
            EnsureFriendlyURL(newAliasPath, "");
        }

		/// <summary>
		/// Ensures friendly url files (directory, default.aspx file)
		/// </summary>
		/// <param name="newAliasPath">AliasPath of the new location for the document.</param>
		/// <param name="oldAliasPath">Old AliasPath for the document or its parent</param>
        public static void EnsureFriendlyURL(string newAliasPath, string oldAliasPath)
        {
            // The unmodified paths are kept because GetFileFolderPath and the recursive call strip
            // the culture themselves; passing already-stripped paths would cut off a real segment.
            string orgNewAliasPath = newAliasPath;
            string orgOldAliasPath = oldAliasPath;

            if (oldAliasPath == null)
            {
                oldAliasPath = "";
            }

            // Ensure new files only if the friendly url option is set
            if (!IsUsingFriendlyURLs(newAliasPath))
            {
                return;
            }

            bool useMultilingualSupport = UseMultilingualSupport();

            // Remove culture part
            if ((useMultilingualSupport) && (newAliasPath.Split('/').Length > 2))
            {
                newAliasPath = RemoveCultureFromAliasPath(newAliasPath);
                if (oldAliasPath.Split('/').Length > 2)
                {
                    oldAliasPath = RemoveCultureFromAliasPath(oldAliasPath);
                }
            }

            // Rename the old folders if alias path changed
            if ((oldAliasPath + "") != "")
            {
                string oldPath = HttpContext.Current.Server.MapPath(AddWebApplicationPath(oldAliasPath));
                string newPath = HttpContext.Current.Server.MapPath(AddWebApplicationPath(newAliasPath));

                // Rename virtual folder
                if (Directory.Exists(oldPath))
                {
                    // First make sure that all the parent folders are created
                    EnsureDiskPath(newPath, HttpContext.Current.Server.MapPath(GetWebApplicationVirtualPath()));
                    if (oldPath != newPath)
                    {
                        try
                        {
                            // Try to rename the virtual folder, if fails, move content
                            DirectoryHelper.MoveDirectory(oldPath, newPath);
                        }
                        catch
                        {
                            // The copy fallback leaves the old folder in place.
                            DirectoryHelper.CopyDirectory(oldPath, newPath);
                        }
                    }
                }
                else
                {
                    // Create the new location when the old disk folder does not exist
                    EnsureFriendlyURL(orgNewAliasPath); // Passed the original alias path because this function cut the multilingual part
                }

                // Rename files folder
                if (Directory.Exists(GetFileFolderPath(orgOldAliasPath + "/NOTHING")))
                {
                    EnsureDiskPath(GetFileFolderPath(orgNewAliasPath + "/NOTHING"), HttpContext.Current.Server.MapPath(GetWebApplicationVirtualPath()));

                    if (oldAliasPath != newAliasPath)
                    {
                        try
                        {
                            // Try to rename the virtual folder, if fails, move content
                            DirectoryHelper.MoveDirectory(GetFileFolderPath(orgOldAliasPath + "/NOTHING"), GetFileFolderPath(orgNewAliasPath + "/NOTHING"));
                        }
                        catch
                        {
                            DirectoryHelper.CopyDirectory(GetFileFolderPath(orgOldAliasPath + "/NOTHING"), GetFileFolderPath(orgNewAliasPath + "/NOTHING"));
                        }
                    }
                }
            }

            // Folder renames happen even when placeholder generation is off; only the default.aspx
            // creation is skipped.
            if (!GenerateFriendlyUrlFiles())
            {
                return;
            }

            // Create the file for the new node
            try
            {
                // Make sure the default.aspx file exists - if not and there is a document that will produce error 500
                string newFilePath = HttpContext.Current.Server.MapPath(AddWebApplicationPath(newAliasPath + "/default.aspx"));
                EnsureDiskPath(newFilePath, HttpContext.Current.Server.MapPath(GetWebApplicationVirtualPath()));
                // An existing default.aspx is never overwritten.
                if (!File.Exists(newFilePath))
                {
                    StreamWriter sw = File.CreateText(newFilePath);
                    sw.WriteLine("This is an empty ASPX file. It's used by the URL rewriting engine. Please do not remove it.");
                    sw.Flush();
                    sw.Close();
                }
            }
            catch
            {
            }

        } 
       
        /// <summary>
		/// Deletes a physical folder, which is connected wtih the document with given alias path
		/// </summary>
		/// <param name="aliasPath">AliasPath of the document</param>
        public static void DeleteFriendlyURL(string aliasPath)
        {
            // Use detailed deletion only if default language is used
            if ((UseMultilingualSupport())
                 && (aliasPath.Split('/').Length > 2))
            {
                // In multilingual mode, folders are deleted only for the default-culture version,
                // because the other cultures share the same culture-less folders.
                if (Strings.Trim(Strings.LCase(aliasPath.Split('/')[1] + "")) != Strings.Trim(Strings.LCase(ConfigurationSettings.AppSettings["CMSDefaultCultureCode"] + "")))
                {
                    return;
                }

                aliasPath = RemoveCultureFromAliasPath(aliasPath);
            }

            string path = HttpContext.Current.Server.MapPath(AddWebApplicationPath(aliasPath));

            if (Directory.Exists(path))
            {
                try
                {
                    // The folder is deleted recursively together with every child page's folder,
                    // and errors such as locked files are ignored.
                    Directory.Delete(path, true);
                }
                catch
                {
                }
            }

            // This builds the attachment folder of the document itself, unlike GetFileFolderPath,
            // which drops the last segment and never special-cases "/files".
            if (Directory.Exists(GetAttachmentBaseDiskPath() + Strings.Replace(aliasPath, "/", "\\", 1, -1, CompareMethod.Binary)))
            {
                try
                {
                    Directory.Delete(GetAttachmentBaseDiskPath() + Strings.Replace(aliasPath, "/", "\\", 1, -1, CompareMethod.Binary), true);
                }
                catch
                {
                }
            }
        }
    }
}
