using System;
using System.Xml;
using System.IO;
using System.Collections;

namespace Kentico.CMS.MetadataEngine
{
    /// <summary>
    /// Provider for parsing settings file
    /// </summary>
    public class SettingsProvider
    {
         #region "Variables"

        /// <summary>
        /// Cache of setting values keyed by lowercase 'app.class.key'; null means not loaded yet.
        /// </summary>
        private static Hashtable settings = null;

         #endregion


         #region "Methods"

        /// <summary>
        /// Clears the cached settings.
        /// </summary>
        public static void ClearSettings()
        {
            settings = null;
        }


        /// <summary>
        /// Gets the settings value
        /// </summary>
        /// <param name="valueKey">Settings key in format 'app.class.key'</param>
        public static string GetSettingsValue(string valueKey)
        {
            LoadSettings();

            // A missing key gives null from the Hashtable, which Convert.ToString turns into an
            // empty string, so callers never get null.
            return Convert.ToString(settings[valueKey.ToLower()]);
        }


        /// <summary>
        /// Loads the settings from the files
        /// </summary>
        protected static void LoadSettings()
        {
            // If the hashtable of settings is initialized, return
            if (settings != null)
            {
                return;
            }
            else
            {
                // Built in a local table and assigned only after every folder has been scanned.
                Hashtable tempCol = new Hashtable();

                // Get the folder name
                DirectoryInfo appDir = new DirectoryInfo(Functions.GetMetadataPath());

                if (appDir != null)
                {
                    // Get all the subdirectories (Apps)                   
                    DirectoryInfo[] apps = appDir.GetDirectories();

                    foreach (DirectoryInfo app in apps)
                    {
                        // Get the subdirectories (Classes)
                        DirectoryInfo[] classes = app.GetDirectories();

                        foreach (DirectoryInfo classNm in classes)
                        {
                            string fileName = classNm.FullName + "\\settings.config";
                            if (System.IO.File.Exists(fileName))
                            {
                                string classNamespace = app.Name + "." + classNm.Name;
                                classNamespace = classNamespace.ToLower();

                                // A malformed file or an "add" element without key or value stops
                                // loading; the settings read so far are published and kept until
                                // cleared.
                                try
                                {
                                    XmlDocument doc = new XmlDocument();
                                    doc.Load(fileName);

                                    XmlNode root = doc.DocumentElement;
                                    XmlNodeList nodeList = root.SelectNodes("add");

                                    foreach (XmlNode node in nodeList)
                                    {
                                        string key = node.Attributes["key"].Value.ToLower();
                                        // Values are lowercased as well as keys, so every value
                                        // read back is lowercase even though SetSettingsValue
                                        // writes it as given.
                                        string value = node.Attributes["value"].Value.ToLower();
                                        tempCol[classNamespace + "." + key] = value;
                                    }
                                }
                                catch
                                {
                                    // No settings are cached, so a later call loads them again
                                    settings = null;
                                    // Throw the new error
                                    throw new Exception("Failed to load the settings for class: " + classNamespace + ", please check the file " + fileName);
                                }
                            }
                        }
                    }
                }

                // Enable the settings
                settings = tempCol;
            }
        }
        #endregion
    }
}
