/*
 * Checks a 28-character license key and returns the first failed check as a
 * LicenseValidityResultEnum value. ValidateLicense tests, in order, the length, a checksum from
 * ValidateCheckSum, the product prefix, an optional expiry date and finally a host binding. For
 * the host binding, ParseWebName reduces a URL to its host name, and EncodeSHA1 hashes trailing
 * characters of that host for comparison with four key characters. Every hash is an uppercase hex
 * SHA-1 of ASCII bytes.
 */
namespace Kentico.LicenseProvider
{
    using System;
    using System.Text;
    using System.Security.Cryptography;
    using Microsoft.VisualBasic;

    public class LicenseValidator
    {
        private const string SECRET = "LICENSE_SALT_PLACEHOLDER";

        private const string PRODUCT1 = "CS01";
        private const string PRODUCT2 = "CX01";

        public static LicenseValidityResultEnum ValidateLicense(string key, string webServerName)
        {

            // Normalising first makes the checks ignore case and surrounding spaces; a null key
            // becomes "" and fails the length check.
            string productCode = (key + "").Trim().ToUpper();
            string webName = null;

            // Check length
            if (productCode.Length != 28)
            {
                return LicenseValidityResultEnum.InvalidFormat;
            }
            // Validate checksum
            if (!ValidateCheckSum(productCode))
            {
                return LicenseValidityResultEnum.InvalidChecksum;
            }
            // Check product code
            if (!(productCode.StartsWith(PRODUCT1) | productCode.StartsWith(PRODUCT2)))
            {
                return LicenseValidityResultEnum.InvalidProduct;
            }

            // Check expiration date
            if (productCode.Substring(13, 8) != "00000000")
            {
                DateTime expirationDate = new DateTime(System.Int32.Parse(productCode.Substring(13, 4)), System.Int32.Parse(productCode.Substring(17, 2)), System.Int32.Parse(productCode.Substring(19, 2)));

                // Comparing with today's date keeps the key valid through its expiry day.
                if (expirationDate < DateTime.Now.Date)
                {
                    return LicenseValidityResultEnum.Expired;
                }
            }

            // Check URL if this not whole license check procedure
            if ((System.Web.HttpContext.Current != null) & (webServerName + "" == ""))
            {
                webName = ParseWebName(System.Web.HttpContext.Current.Request.Url.ToString().ToUpper());
            }
            else if (webServerName + "" != "")
            {
                webName = ParseWebName(webServerName);
            }

            if ((webName + "" != "") && webName.ToUpper() != "LOCALHOST")
            {

                if (productCode.Substring(5, 4).ToUpper() != EncodeSHA1(Strings.Right(webName.ToUpper(), System.Int32.Parse(productCode.Substring(10, 2)))).Substring(0, 4).ToUpper())
                {
                    return LicenseValidityResultEnum.InvalidURL;
                }
            }

            return LicenseValidityResultEnum.OK;
        }


        /// <summary>
        /// Returns base domain without port and file name
        /// </summary>
        /// <param name="url">Original URL</param>
        private static string ParseWebName(string url)
        {
            string name = null;
            string[] arr = null;

            if (Strings.InStr(url, "://", CompareMethod.Binary) > 0)
            {
                name = url.Substring(Strings.InStr(url, "://", CompareMethod.Binary) + 2);
            }
            else
            {
                name = url;
            }

            if (Strings.InStr(name, "/", CompareMethod.Binary) > 0)
            {
                name = name.Substring(0, name.IndexOf("/"));
            }

            if (Strings.InStr(name, ":", CompareMethod.Binary) > 0)
            {
                arr = name.Split(':');
                name = arr[0];
            }

            return name;
        }


        private static bool ValidateCheckSum(string key)
        {
            // The last six key characters must match the start of the digest of the first 22
            // characters plus the salt.
            return EncodeSHA1(key.Substring(0, 22) + SECRET).ToUpper().StartsWith(key.Substring(22, 6).ToUpper());
        }


        private static string EncodeSHA1(string txt)
        {
            SHA1CryptoServiceProvider SHA = new SHA1CryptoServiceProvider();
            byte[] bt = null;
            int i = 0;

            bt = SHA.ComputeHash(Encoding.ASCII.GetBytes(txt));
            txt = "";

            for (i = 0; i <= bt.Length - 1; i++)
            {
                // PadLeft keeps bytes below 16 two digits wide, so the digest is always 40
                // characters.
                txt += Conversion.Hex(bt[i]).PadLeft(2, '0').ToUpper();
            }

            return txt;
        }
    }
}
