/*
 * Reads and writes settings kept as key elements with id and value attributes in an XML file under
 * the web application root, and caches them in a static case-insensitive hashtable. The static
 * constructor works out the file path once through the current HTTP context, so the class must
 * first be used during a request. Each typed getter goes through GetStringValue, which loads the
 * cache on first use. SetValue writes one value to the file and then reloads the whole cache.
 */
using System;
using System.Collections;
using System.Configuration;
using System.IO;
using System.Xml;
using System.Web;


namespace Kentico.Configuration {
public class ConfigManager {
    /// <summary>
    /// Null until the first ReloadSettings call, then kept and refilled in place; key lookups
    /// ignore case.
    /// </summary>
    private static System.Collections.Hashtable mConfig;
    private static string mPath;

    private ConfigManager() {
    }
    /// <summary>
    /// HttpContext.Current must be non-null here, or type initialization fails and every later use
    /// of the class throws.
    /// </summary>
    static ConfigManager() {
        // Get application root directory
        mPath = HttpContext.Current.Server.MapPath(AddWebApplicationPath("configuration.xml"));
    }

    private static string GetWebApplicationVirtualPath() {
        // A missing or empty app setting falls back to "~/.", the application root.
        if ((ConfigurationManager.AppSettings["CMSWebApplicationVirtualPath"] == null) || (ConfigurationManager.AppSettings["CMSWebApplicationVirtualPath"] + "" == "")) {
            return "~/.";
        }
        else {
            return ConfigurationManager.AppSettings["CMSWebApplicationVirtualPath"];
        }
    }

    public static string AddWebApplicationPath(string path) {
        if (!path.StartsWith("/")) {
            path = "/" + path;
        }
        // Examples: unset gives "~/." (nothing to trim), so "configuration.xml" becomes
        // "~/./configuration.xml"; "/cms/" gives "/cms/configuration.xml"; "/" trims to empty, so
        // the result is just "/configuration.xml".
        string applicationVirtualPath = GetWebApplicationVirtualPath().TrimEnd('/');
        if (applicationVirtualPath + "" == "") {
            return path;
        }
        else {
            return applicationVirtualPath + path;
        }
    }

    public static bool GetBooleanValue(string keyId) {
        string valueString = GetStringValue(keyId);
        try {
            return bool.Parse(valueString);
        }
        catch {
            // Any parse failure becomes InvalidCastException naming the key and its raw value; a
            // missing key still surfaces as XmlException from GetStringValue.
            throw new InvalidCastException(string.Format("The value \"{1}\" of the required configuration key {0} is invalid.", keyId, valueString));
        }
    }

    public static double GetDoubleValue(string keyId) {
        string valueString = GetStringValue(keyId);
        try {
            // double.Parse follows the current culture, so the decimal separator the file needs
            // can change with it.
            return double.Parse(valueString);
        }
        catch {
            throw new InvalidCastException(string.Format("The value \"{1}\" of the required configuration key {0} is invalid.", keyId, valueString));
        }
    }

    public static int GetIntegerValue(string keyId) {
        string valueString = GetStringValue(keyId);
        try {
            return int.Parse(valueString);
        }
        catch {
            throw new InvalidCastException(string.Format("The value \"{1}\" of the required configuration key {0} is invalid.", keyId, valueString));
        }
    }

    public static string GetStringValue(string keyId) {
        if (mConfig == null) {
            // Load all keys (first start of application)
            ReloadSettings();
        }
        // Readers share this lock with ReloadSettings, so they wait while the table is being
        // cleared and refilled.
        lock (mConfig.SyncRoot) {
            if (!mConfig.Contains(keyId)) {
                throw new XmlException(string.Format("The required configuration key {0} was not found.", keyId));
            }
            return Convert.ToString(mConfig[keyId]);
        }
    }

    public static void ReloadSettings() {
        // Raise the exception if file doesn't exist
        if (!File.Exists(mPath)) {
            throw new FileNotFoundException("Kentico CMS configuration file does not exist.");
        }
        // Load the settings from XML file
        XmlDocument xml = new XmlDocument();
        // With no resolver, external DTDs and entities referenced by the file are not fetched.
        xml.XmlResolver = null;
        XmlNodeList configurationNodes = null;
        xml.Load(mPath);

        // Get all the keys
        configurationNodes = xml.SelectNodes("//key");

        if (mConfig == null) {
            mConfig = new Hashtable(CaseInsensitiveHashCodeProvider.Default, CaseInsensitiveComparer.Default);
        }
        lock (mConfig.SyncRoot) {
            // Clear the items
            mConfig.Clear();

            // Loop thru all the elements
            foreach (XmlNode settingNode in configurationNodes) {
                // A duplicate id (even one differing only in case) makes Add throw and leaves the
                // cache partly filled; a key without an id or value attribute throws
                // NullReferenceException.
                mConfig.Add(settingNode.Attributes["id"].Value, settingNode.Attributes["value"].Value);
            }
        }
    }

    public static void SetValue(string keyId, string value) {
        // Raise the exception if file doesn't exist
        if (!File.Exists(mPath)) {
            throw new FileNotFoundException("Kentico CMS configuration file does not exist.");
        }
        // Load the settings from XML file
        XmlDocument xml = new XmlDocument();
        xml.XmlResolver = null;
        XmlNode configurationNode = null;
        xml.Load(mPath);

        // Get the key
        foreach (XmlNode keyNode in xml.SelectNodes("//key")) {
            XmlAttribute idAttribute = keyNode.Attributes["id"];
            // This match is case-sensitive and takes the first key found, unlike the
            // case-insensitive cache lookups.
            if ((idAttribute != null) && (idAttribute.Value == keyId)) {
                configurationNode = keyNode;
                break;
            }
        }
        if (configurationNode == null) {
            // Key was not found
            throw new XmlException("Specified configuration key does not exist.");
        }
        // Key found, set value
        configurationNode.Attributes["value"].Value = value;

        // Save to file
        xml.Save(mPath);

        // Reload seetings
        ReloadSettings();
    }
}
}
