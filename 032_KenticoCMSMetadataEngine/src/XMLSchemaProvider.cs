using System;
using System.Collections;
using System.IO;
using System.Xml;

namespace Kentico.CMS.MetadataEngine
{
	/// <summary>
	/// Provides the class schemas loaded from the metadata files.
	/// </summary>
	public class XMLSchemaProvider
	{
		// Hashtable
		// Key      - full class name
		// Value    - the schema
		private static Hashtable schemes = null;


		/// <summary>
		/// Clears the hashtable with schemes.
		/// </summary>
		public static void ClearSchemes()
		{
			schemes = null;
		}


		/// <summary>
		/// Gets the schema from the hashtable - if the table is null, loads the schemes from the metadata files.
		/// </summary>
		public static XmlNodeReader GetXMLSchema(string className)
		{
			LoadSchemes();
			// Keys are lower-cased, so the lookup is case-insensitive. Null is returned for an
			// unknown class.
			XmlDocument schema = ((XmlDocument)(schemes[className.ToLower()]));

			if (schema != null)
			{
				// Each call gets a new reader over the same cached document.
				return new XmlNodeReader(schema.DocumentElement);                
			}

			return null;
		}


		/// <summary>
		/// Loads the schemes into the hashtable.
		/// </summary>
		protected static void LoadSchemes()
		{
			// Loading runs once. Later calls reuse the table until ClearSchemes resets it.
			if (schemes != null)
			{
				return;
			}

			Hashtable schemeTmp = new Hashtable();
			XmlDocument tableToLoad = null;
			string path = null;

			DirectoryInfo dirInfo = new DirectoryInfo(Functions.GetMetadataPath());
			if (dirInfo != null) 
			{
				DirectoryInfo[] schemeDirs = dirInfo.GetDirectories();

				foreach (DirectoryInfo schemaDir in schemeDirs)
				{
					// The layout is <metadata>\<application>\<class>\schema.config. Class
					// directories without that file are ignored.
					DirectoryInfo[] classDirs = schemaDir.GetDirectories();
					foreach (DirectoryInfo classDir in classDirs)
					{
						path = classDir.FullName + "\\schema.config";
						// Check that the file exists
						if (File.Exists(path))
						{
							// Get the class name
							string name = schemaDir.Name + "." + classDir.Name;
							name = name.ToLower();

							// Add the schema to hashtable
							try
							{
								// Read the file
								tableToLoad = new XmlDocument();
								// Without a resolver, no external DTDs or entities are fetched.
								tableToLoad.XmlResolver = null;
								tableToLoad.Load(path);
								
								schemeTmp[name] = tableToLoad;
							}
							catch
							{
								// On failure, no table is cached before the throw, so a later
								// call loads the schemes again.
								schemes = null;
								throw new Exception("Failed to load the schema for class: " + name + ", please check the file " + path);
							}
						}
					}
				}
			}

			schemes = schemeTmp;
		}
	}
}
