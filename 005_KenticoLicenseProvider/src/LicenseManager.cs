namespace Kentico.LicenseProvider
{
    using System;
    using System.Configuration;
    using System.Collections;
    using Microsoft.VisualBasic;

    public enum LicenseValidityResultEnum
    {
        OK,
        InvalidProduct,
        InvalidURL,
        Expired,
        InvalidChecksum,
        InvalidFormat,
        Unknown
    }


    /// <summary>
    /// Validates the configured keys once per site address and throws with a readable message when
    /// no key passes.
    /// </summary>
    public class LicenseManager
    {
        static LicenseManager()
        {
            mLicenseWasCheckedOK = false;
            mCheckedURLsResults = new Hashtable();
        }

        /// <summary>
        /// Set once any key validates. Inside a web request the per-address lookup below replaces
        /// it, so it only decides the result when no HttpContext exists.
        /// </summary>
        private static bool mLicenseWasCheckedOK;
        // Last error message
        private static string mErrorMessage;
        /// <summary>
        /// Maps a trimmed, lower-cased scheme-host-port string to its last result, failures
        /// included. A failing address therefore keeps throwing without being revalidated.
        /// </summary>
        private static Hashtable mCheckedURLsResults;


        /// <summary>
        /// Returns result of license validation
        /// </summary>
        /// <param name="url">URL, where should be license validated</param>
        private static LicenseValidityResultEnum CheckValidity(string url)
        {
            // If result is not found, return unknown result
            if (mCheckedURLsResults[url.Trim().ToLower()] != null)
            {
                // Keys must be normalised the same way here as where results are added, or the
                // lookup never hits.
                return (LicenseValidityResultEnum)mCheckedURLsResults[url.Trim().ToLower()];
            }
            else
            {
                return LicenseValidityResultEnum.Unknown;
            }
        }


        /// <summary>
        /// Sets new error message due to new license provider result
        /// </summary>
        /// <param name="result">Actual license provider result</param>
        private static void SetErrorMessage(LicenseValidityResultEnum result)
        {
            switch (result)
            {
                case LicenseValidityResultEnum.Expired:
                    mErrorMessage = "Your license key has expired. Please contact Kentico Software at support@vendor.example for help.";
                    break;

                case LicenseValidityResultEnum.InvalidChecksum:
                    mErrorMessage = "Your license key is invalid.";
                    break;

                case LicenseValidityResultEnum.InvalidFormat:
                    mErrorMessage = "Your license key has wrong format.";
                    break;

                case LicenseValidityResultEnum.InvalidProduct:
                    mErrorMessage = "Your license key is not for this version of Kentico CMS";
                    break;

                case LicenseValidityResultEnum.InvalidURL:
                    mErrorMessage = "Your license key cannot be used for this URL. Please contact Kentico Software at support@vendor.example for help.";
                    break;

                default:
                    mErrorMessage = null;
                    break;
            }
        }


        /// <summary>
        /// Checks validity of license key. 
        /// </summary>
        public static void CheckLicenseValidity()
        {
            string[] keys = null;
            int i = 0;

            // Result of actual license validation
            LicenseValidityResultEnum result = LicenseValidityResultEnum.Unknown;

            // If license was checked before and everything is OK, treat the result as OK
            if (mLicenseWasCheckedOK)
            {
                result = LicenseValidityResultEnum.OK;
            }

            // Get url of the web server page.
            string currentUrl = null;
            if (System.Web.HttpContext.Current != null)
            {   // In web clients
                // Use only scheme, host and port; the license check depends on the site address, not on the path or query string.
                currentUrl = System.Web.HttpContext.Current.Request.Url.GetLeftPart(UriPartial.Authority);
                // Get the remembered result for this URL
                result = CheckValidity(currentUrl);
                // To provide error message text according to license check result
                SetErrorMessage(result);
            }

            // If result is not known, continue with license validation
            if (result == LicenseValidityResultEnum.Unknown)
            {
                // Lock the critical section to assure revalidation of license key is not made on each request
                lock (mCheckedURLsResults)
                {
                    // Cleared so a message left from another address cannot cause a throw after a
                    // successful check.
                    mErrorMessage = null;

                    // Parse license keys
                    keys = Strings.Split(ConfigurationManager.AppSettings["CMSLicenseKey"] + "", ";", -1, CompareMethod.Binary);
                    if (keys.Length == 0)
                    {
                        mErrorMessage = "No license key entered. Please enter the license key in the CMSLicenseKey configuration key.";
                    }
                    else
                    {

                        // Try all license key values if not valid
                        for (i = keys.GetLowerBound(0); i <= keys.GetUpperBound(0); i++)
                        {
                            // Passing an empty server name makes the validator fall back to the
                            // current request address.
                            result = LicenseValidator.ValidateLicense(keys[i], "");
                            // When every key fails, the message reflects the last key tried.
                            SetErrorMessage(result);

                            // If some key value is valid -> remember license validation result as OK and the url still remains the default (No more validation)
                            if (result == LicenseValidityResultEnum.OK)
                            {
                                mLicenseWasCheckedOK = true;

                                if (currentUrl + "" != "")
                                {
                                    // Checked first because Hashtable.Add throws on a duplicate
                                    // key.
                                    if (mCheckedURLsResults[currentUrl.Trim().ToLower()] == null)
                                    {
                                        mCheckedURLsResults.Add(currentUrl.Trim().ToLower(), LicenseValidityResultEnum.OK);
                                    }
                                }

                                // Returning here skips the throw. SetErrorMessage(OK) has already
                                // cleared the message.
                                return;
                            }
                        }

                        // Remember result for currently checked URL
                        if(currentUrl + "" != "")
                        {
                            if (mCheckedURLsResults[currentUrl.Trim().ToLower()] == null)
                            {
                                mCheckedURLsResults.Add(currentUrl.Trim().ToLower(), result);
                            }
                        }
                    }
                }
            }

            // If there is some error message to throw, then validity check wasn't OK
            if (mErrorMessage + "" != "")
            {
                // Any non-empty message means no key was accepted for this address.
                throw new Exception(mErrorMessage);
            }
        }


        /// <summary>
        /// Gets product code from license key
        /// </summary>
        public static string GetProductCode()
        {
            // Get license key
            string key = ConfigurationManager.AppSettings["CMSLicenseKey"] + "";
            // Return product code
            if (key.Length >= 2)
            {
                // Reads the first two characters of the whole setting, so with several keys only
                // the first key counts.
                return key.Substring(0, 2).ToUpper();
            }

            throw new Exception("Kentico.LicenseManager.GetProductCode: The license key is invalid. Please contact Kentico Support at support@vendor.example.");
        }
    }
}
