using System;
using System.IO;
using System.Web;
using System.Data;
using System.Text;
using System.Xml;
using System.Xml.XPath;
using System.Security.Principal;
using System.Data.SqlClient;
using System.Threading;
using Microsoft.Win32;
using Microsoft.VisualBasic;

using Kentico.ResourceManager;

namespace Kentico.CMS.CMSDesk
{
	/// <summary>
	/// Provides installation services.
	/// </summary>
	public class InstallerFunctions
	{
		/// <summary>
		/// Creates directories to ensure that all directories in specified path exist.
		/// </summary>
		/// <param name="path">Path (Directories + file name) to ensure directories in</param>
		public static void EnsureDiskPath(string path)
		{
			// Everything after the last backslash is treated as the file name and is never
			// created. A path with no backslash makes LastIndexOf return -1, and Substring then
			// throws.
			string dir = path.Substring(0, path.LastIndexOf("\\"));
			string[] dirs = dir.Split(new char[] { '\\' });
			// The first segment, such as a drive root, is taken as existing and is never checked.
			string newDir = dirs[0];

			// Each level is created in turn from the root down, so existing levels are skipped and
			// only the missing tail is made.
			for (int i = 1; i <= dirs.GetUpperBound(0); i++)
			{
				newDir += "\\" + dirs[i];

				if (!Directory.Exists(newDir))
				{
					Directory.CreateDirectory(newDir);
				}
			}		
		}
		
		/// <summary>
		/// Tests connection to database.
		/// </summary>
		/// <param name="authenticationMode">Authentication mode</param>
		/// <param name="serverName">Name of server</param>
		/// <param name="databaseName">Name of database</param>
		/// <param name="userName">User name</param>
		/// <param name="password">Password</param>
		public static string TestConnection(SQLServerAuthenticationModeEnum authenticationMode, string serverName, string databaseName, string userName, string password)
		{
			// Returns an empty string on success and the exception message on failure. Callers
			// test for empty rather than catching exceptions.
			SqlConnection connection = new SqlConnection();
			string error = "";
            
			try
			{
				// The 120 is the Connection Timeout in seconds, so an unreachable server can block
				// the request that long.
				connection.ConnectionString = GetConnectionString( authenticationMode, serverName, databaseName, userName, password, 120);				
				connection.Open();
				connection.Close();				
			}
			catch (Exception ex)
			{
				error = ex.Message;
			}
			return error;
		}
		
		/// <summary>
		/// Check for existence of database.
		/// </summary>
		/// <param name="authenticationMode">Authentication mode</param>
		/// <param name="serverName">Name of server</param>
		/// <param name="databaseName">Name of database</param>
		/// <param name="userName">User name</param>
		/// <param name="password">Password</param>
		public static string DatabaseExists(SQLServerAuthenticationModeEnum authenticationMode, string serverName, string databaseName, string userName, string password)
		{
			// Returns empty only when the name is free. A found database and a failed query both
			// return localized text.
			SqlConnection connection = new SqlConnection();
			SqlCommand checkCommand = new SqlCommand("SELECT Count(name) FROM sysdatabases WHERE name = @name",  connection);
			// Appending "" turns a null name into an empty parameter value, since AddWithValue
			// with null would send no value.
			checkCommand.Parameters.AddWithValue("@name", databaseName + "");
			string error = "";
            
			try
			{
				// The query runs against master, because sysdatabases lists every database on the
				// server.
				connection.ConnectionString = GetConnectionString( authenticationMode, serverName, "master", userName, password, 120);
				connection.Open();
				
				if (Convert.ToInt32(checkCommand.ExecuteScalar()) > 0)
				{
					error = ResMan.GetString("Functions.ErrorDatabaseExists");
				}
				connection.Close();				
			}
			catch (Exception ex)
			{
				error = ResMan.GetString("Functions.ErrorDatabaseNameText") + " " + ex.Message;
			}
			return error;
		}

		/// <summary>
		/// Creates connection string according mode. 
		/// </summary>
		/// <param name="authenticationMode">Authentication mode</param>
		/// <param name="serverName">Server name</param>
		/// <param name="databaseName">Database name</param>
		/// <param name="userName">User name</param>
		/// <param name="password">Password</param>
		/// <param name="timeout">Connection timeout</param>
        public static string GetConnectionString(SQLServerAuthenticationModeEnum authenticationMode, string serverName, string databaseName, string userName, string password, int timeout)
        {
            // Any mode other than SQLServerAuthentication falls to integrated security, and then
            // the user name and password are ignored.
            if (authenticationMode == SQLServerAuthenticationModeEnum.SQLServerAuthentication)
            {
                // Values are concatenated as they are, so a value containing ';' or '=' changes
                // the meaning of the connection string.
                return "Persist Security Info=False;database=" + databaseName + ";server=" + serverName + ";user id=" + userName + ";password=" + password + ";Current Language=English;Connection Timeout=" + timeout + ";";
            }
            else
            {
                return "Persist Security Info=False;Integrated Security=SSPI;database=" + databaseName + ";server=" + serverName + ";Current Language=English;Connection Timeout=" + timeout + ";";
            }
        }
		
		/// <summary>
		/// Replaces specified substring in file.
		/// </summary>
		/// <param name="filePath">Path to file to replace in</param>
		/// <param name="what">String to replace</param>
		/// <param name="replaceWith">String to be replaced with</param>
        /// <param name="encoding">Encoding</param>
		public static void ReplaceInFile(string filePath, string what, string replaceWith, Encoding encoding)
		{
			StreamReader sr = null;
			string theWholeFile = null;
            StreamWriter sw = null;
            // A null encoding means the system ANSI code page. This affects only the write,
            // because the read uses File.OpenText.
            if (encoding == null)
            {
                encoding = Encoding.Default;
            }

			sr = File.OpenText(filePath);
			theWholeFile = sr.ReadToEnd();
			sr.Close();
			
			// Start 1 and count -1 replace every occurrence, with a case-sensitive match.
			theWholeFile = Strings.Replace(theWholeFile, what, replaceWith, 1, -1, CompareMethod.Binary);

			// The file is deleted before it is rewritten, so a failure while writing leaves it
			// missing or partial.
			File.Delete(filePath);

			sw = new StreamWriter(filePath, false, encoding);
			
			sw.Write(theWholeFile);
			sw.Close();
		}

        /// <summary>
        /// Replaces specified substring in file.
        /// </summary>
        /// <param name="filePath">File path</param>
        /// <param name="what">Substring to find</param>
        /// <param name="replaceWith">Substring to replace with</param>
        public static void ReplaceInFile(string filePath, string what, string replaceWith)
        {
            ReplaceInFile(filePath, what, replaceWith, null);
        }

		/// <summary>
		/// Modifies web.info file to point to another url.
		/// </summary>
		/// <param name="filePath">Path to web file</param>
		/// <param name="newUrl">URL to be set for web</param>
		public static void UpdateWebInfo(string filePath, string newUrl)
		{
			XmlDocument xdoc = new XmlDocument();
			// With no resolver set, external DTDs and entities are not fetched while loading.
			xdoc.XmlResolver = null;
			xdoc.Load(filePath);
			// Throws if the Web element or its URLPath attribute is absent.
			xdoc.SelectSingleNode("/VisualStudioUNCWeb/Web").Attributes["URLPath"].InnerText = newUrl;
			xdoc.Save(filePath);
		}

		/// <summary>
		/// Modifies project file to point to another url.
		/// </summary>
		/// <param name="filePath">Path to project file</param>
		/// <param name="newPath">Path to be set for project</param>
		public static void UpdateOutputPath(string filePath, string newPath)
		{
			XmlDocument xdoc = new XmlDocument();
			XmlNode config = null;
			XmlNodeList configList = null;
			xdoc.XmlResolver = null;
			xdoc.Load(filePath);
			
			// A VisualBasic project section takes precedence; otherwise the CSHARP configs are
			// used. If neither exists, the list is empty and the file is saved unchanged.
			if(xdoc.SelectNodes("/VisualStudioProject/VisualBasic").Count == 0)
			{
				configList = xdoc.SelectNodes("/VisualStudioProject/CSHARP/Build/Settings/Config");
			}
			else
			{
				configList = xdoc.SelectNodes("/VisualStudioProject/VisualBasic/Build/Settings/Config");
			}
			
			foreach(XmlNode node in configList)
			{
				config = node;
				// Every build configuration gets the same path. A Config without OutputPath
				// throws.
				config.Attributes["OutputPath"].InnerText = newPath;
			}
			
			xdoc.Save(filePath);
		}
	}
}
