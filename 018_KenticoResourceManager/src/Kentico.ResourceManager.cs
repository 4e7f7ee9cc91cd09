/*
 * Loads strings from a .resx file and its culture-specific sibling files into one synchronized
 * hashtable, then answers lookups by key and culture. The constructor parses the given file first
 * and then each matching sibling, all through LoadFile, which shares the table. Keys are stored as
 * lowercased culture code, a dot, then the resource name, with "#default#" standing for the file
 * without a culture part.
 */
namespace Kentico.ResourceManager
{
    public class FileResourceManager
    {
        public System.Collections.Hashtable mResources;
        public System.Collections.Hashtable mWrappedResourceTable;
        
        public FileResourceManager(string resourceFilePath)
        {
            if ((resourceFilePath == null) || (resourceFilePath + "" == ""))
            {
                throw new System.ArgumentNullException("resourceFilePath", "The resourceFilePath cannot be empty");
            }
            LoadFile(resourceFilePath);
            // Sibling files come from the same directory with a pattern built from the base name,
            // so "Strings.resx" yields "Strings.*.resx".
            string[] files = System.IO.Directory.GetFiles(System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(resourceFilePath)), (System.IO.Path.GetFileNameWithoutExtension(resourceFilePath) + ".*.resx"));
            int i = 0;
            for (i = 0; (i <= files.GetUpperBound(0)); i = (i + 1))
            {
                LoadFile(files[i]);
            }
        }
        
        /// <summary>
        /// Tries the lowercased culture first, then the default entry, and returns an empty string
        /// when neither exists; the key itself is not lowercased, so names match case-sensitively.
        /// </summary>
        public string GetString(string key, string cultureCode)
        {
            if (mResources.ContainsKey((cultureCode.ToLower() + ("." + key))))
            {
                return System.Convert.ToString(mResources[(cultureCode.ToLower() + ("." + key))]);
            }
            if (mResources.ContainsKey(("#default#." + key)))
            {
                return System.Convert.ToString(mResources[("#default#." + key)]);
            }
            return "";
        }
        
        protected void LoadFile(string resourceFilePath)
        {
            if ((resourceFilePath == null) || (resourceFilePath + "" == ""))
            {
                throw new System.ArgumentNullException("resourceFilePath", "The resourceFilePath cannot be empty");
            }
            if (!System.IO.File.Exists(resourceFilePath))
            {
                throw new System.IO.FileNotFoundException(("The resource file cannot be found: " + resourceFilePath));
            }
            System.Xml.XmlDocument resourceDoc = new System.Xml.XmlDocument();
            resourceDoc.XmlResolver = null;
            System.Xml.XmlNodeList resourceNodes = null;
            System.Xml.XmlNode resourceNode = null;
            string cultureCode = null;
            string resourceKey = null;
            string fileName = System.IO.Path.GetFileName(resourceFilePath);
            string[] fileNameNoExtension = fileName.Split('.');
            // Two dot-separated parts, as in "Strings.resx", mean the default culture;
            // "Strings.de-DE.resx" gives "de-DE".
            if ((fileNameNoExtension.GetUpperBound(0) == 1))
            {
                cultureCode = "#default#";
            }
            else
            {
                cultureCode = fileNameNoExtension[1];
            }
            resourceDoc.Load(resourceFilePath);
            resourceNodes = resourceDoc.SelectNodes("/root/data");
            if ((mResources == null))
            {
                // Only the first loaded file sizes the table, at five times its entry count.
                mWrappedResourceTable = new System.Collections.Hashtable((resourceNodes.Count * 5));
                mResources = System.Collections.Hashtable.Synchronized(mWrappedResourceTable);
            }
            foreach (System.Xml.XmlNode tempLoopVar_resourceNode in resourceNodes)
            {
                resourceNode = tempLoopVar_resourceNode;
                resourceKey = (cultureCode.ToLower() + ("." + resourceNode.Attributes["name"].Value));
                // An existing key keeps its value, so the first file or entry loaded for a culture
                // and name wins.
                if ((mResources.ContainsKey(resourceKey) == false))
                {
                    System.Xml.XmlNode valueNode = resourceNode.SelectSingleNode("value");
                    // Data entries without a value child are skipped.
                    if ((valueNode != null))
                    {
                        mResources.Add(resourceKey, valueNode.InnerText);
                    }
                }
            }
        }
    }
}
