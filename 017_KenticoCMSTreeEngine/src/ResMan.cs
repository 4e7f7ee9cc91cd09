using System.Web;
using Microsoft.VisualBasic;
using Kentico.ResourceManager;

namespace Kentico.CMS.TreeEngine
{
	/// <summary>
	/// Summary description for ResMan.
	/// </summary>
	public class ResMan
	{
		/// <summary>
		/// Resource manager
		/// </summary>
		private static FileResourceManager mResMan = null;


		/// <summary>
		/// Gets the specified string from the resources manager for the current UI culture
		/// </summary>
		/// <param name="stringName">Resource string key</param>
		/// <returns>Specified string in respect to cutrent UI culture, returns name on error</returns>
		public static string GetString(string stringName)
		{
			if (mResMan == null)
			{
				// The resource file is loaded once on first use and kept in a static field for the
				// life of the application; this needs an active HTTP context.
				mResMan = new FileResourceManager(HttpContext.Current.Server.MapPath("~/cms_resources/Kentico-CMS-CMSDesk.resx"));
			}

			return mResMan.GetString(stringName, Functions.GetDefaultCulture());
		}
    }
}
