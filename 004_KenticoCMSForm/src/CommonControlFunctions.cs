/*
 * Reads the multilingual app setting and, when it is on, strips the leading culture segment from
 * alias paths.
 */
using System;
using System.Configuration;
using System.Web;

namespace Kentico.CMS.Form
{
    public class CommonControlFunctions
    {
        public static bool UseMultilingualSupport()
        {
            // Appending an empty string turns a missing setting into an empty string, so the check
            // yields false instead of throwing.
            if ((ConfigurationManager.AppSettings["CMSUseMultilingualSupport"] + "").ToLower() == "true")
            {
                return true;
            }
            return false;
        }

        public static string RemoveCultureFromAliasPath(string aliasPath)
        {
            if (UseMultilingualSupport())
            {
                // For "/en-US/Products", segment one is "en-US" (length 5), so Substring(6)
                // returns "/Products".
                return aliasPath.Substring(aliasPath.Split('/')[1].Length + 1);
            }
            return aliasPath;
        }
    }
}
