using System;
using System.Web;

using Kentico.CMS.DataEngine;

namespace Kentico.CMS.Newsletter
{
	/// <summary>
	/// Helper functions for newsletter e-mails.
	/// </summary>
	public class Functions
    {
        #region "Constructor"

        /// <summary>
        /// Functions constructor.
        /// </summary>
		public Functions()
        {
		}

        #endregion


        #region "HTML functions"

        /// <summary>
        /// Returns HTML with every link Absolute.
        /// This is used for welcome and unsubscription newsletter mailas/
        /// </summary>
        /// <param name="text">HTML</param>
        /// <returns>HTML with absolute links</returns>
        public static string MakeLinksAbsolute(string text)
        {
            System.Text.RegularExpressions.Regex rgx = new System.Text.RegularExpressions.Regex("(?<prefix>\\s(src|href)\\s*" + "=\\s*)(((?<quote>\')(?<link>\\S*)\')|((?<quote>\")(?<link>\\S*)\"))");
            return rgx.Replace(text, new System.Text.RegularExpressions.MatchEvaluator(LinkMatch));
        }

        /// <summary>
        /// Match evaluator.
        /// </summary>
        /// <param name="m">Match pattern</param>
        /// <returns>Matched link</returns>
        public static string LinkMatch(System.Text.RegularExpressions.Match m)
        {
            string relativeUrl = m.Groups["link"].Value;
            string absoluteUrl = MakeAbsolute(relativeUrl);
            return (m.Groups["prefix"].Value + m.Groups["quote"].Value + absoluteUrl + m.Groups["quote"].Value);
        }

        /// <summary>
        /// Convets the URL to absolute URL.
        /// </summary>
        /// <param name="relativeUrl">Relative URL</param>
        /// <returns>Absolute URL</returns>
        public static string MakeAbsolute(string relativeUrl)
        {
            if (relativeUrl.StartsWith("/"))
            {
                string basePart = HttpContext.Current.Request.Url.AbsoluteUri.Substring(0, HttpContext.Current.Request.Url.AbsoluteUri.Length - HttpContext.Current.Request.Url.PathAndQuery.Length);
                if (!basePart.EndsWith("/"))
                {
                    basePart += "/";
                }

                return basePart + relativeUrl.TrimStart('/');
            }

            return relativeUrl;
        }
        #endregion 
          
    }


    /// <summary>
    /// Subscription result enumeration.
    /// </summary>
    public enum SubscriptionResultEnum
    {
        SubscriptionSuccessful = 0,
        UserAlreadySubscribed = 1
    }
}
