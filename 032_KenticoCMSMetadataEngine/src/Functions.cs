using System.Configuration;
using System.Web;

namespace Kentico.CMS.MetadataEngine
{
    /// <summary>
    /// Common helper functions.
    /// </summary>
    class Functions
    {
        /// <summary>
        /// Returns the metadata root folder path
        /// </summary>
        public static string GetMetadataPath()
        {
            // Get folder from the app config
            string metaFolder = null;
            if (ConfigurationManager.AppSettings["CMSMetadataFolder"] == null)
            {
                // The folder defaults to "metadata" when the setting is missing or empty.
                metaFolder = "metadata";
            }
            else
            {
                metaFolder = ConfigurationManager.AppSettings["CMSMetadataFolder"];
            }
            if ((metaFolder + "") == "")
            {
                metaFolder = "metadata";
            }

            // Ensure path
            if (HttpContext.Current != null)
            {
                // Under ASP.NET the path is mapped to a physical path; outside a request it is
                // returned as is, relative to the working directory.
                metaFolder = HttpContext.Current.Server.MapPath(metaFolder);
            }

            return metaFolder;
        }
    }
}
