using System;
using System.Collections;
using System.IO;
using System.Xml;

namespace Kentico.CMS.MetadataEngine
{
	/// <summary>
	/// Basic queries enumeration.
	/// </summary>
	public enum BasicQueriesEnum
	{
		/// <summary>
		/// Select query.
		/// </summary>
		SelectQuery = 1,
		/// <summary>
		/// Insert query.
		/// </summary>
		InsertQuery = 2,
		/// <summary>
		/// Update query.
		/// </summary>
		UpdateQuery = 3,
		/// <summary>
		/// Delete query.
		/// </summary>
		DeleteQuery = 4,
		/// <summary>
		/// Select By Path query.
		/// </summary>
		SelectByPathQuery = 5,      
		/// <summary>
		/// Search tree query.
		/// </summary>
		SearchTreeQuery = 6
	}


	/// <summary>
	/// Metadata query type enumeration.
	/// </summary>
	public enum MetadataQueryTypeEnum
	{
		/// <summary>
		/// SQL query.
		/// </summary>
		SQLQuery	    = 0,
		/// <summary>
		/// Stored procedure.
		/// </summary>
		StoredProcedure = 1
	}
	
	
	/// <summary>
	/// Provides the queries loaded from the metadata files.
	/// </summary>
	public class QueryProvider
	{
		// Hashtable
		// Key      - identificational query identity
		// Value	- query
		private static Hashtable queries = null;

		/// <summary>
		/// Clears the hashtable with queries.
		/// </summary>
		public static void ClearQueries()
		{
			queries = null;
		}


		/// <summary>
		/// Returns the query object.
		/// </summary>
		/// <param name="queryName">Query name.</param>
		/// <returns>MetadataQuery object.</returns>
		public static MetadataQuery GetQuery(string queryName)
		{
			LoadQueries();
			// The name must be "application.class.queryid" in any case, e.g. "App.Cls.Select" is
			// stored as "app.cls.select".
			MetadataQuery queryObj = ((MetadataQuery)(queries[queryName.ToLower()]));

			if (queryObj == null)
			{
				return null;
			}					
			else 
			{
				// Callers get the result of Clone rather than the cached object itself.
				return queryObj.Clone();
			}
		}	
	

		/// <summary>
		/// Loads the queries into the hashtable.
		/// </summary>
		protected static void LoadQueries()
		{
			// Loading runs once. Later calls reuse the table until ClearQueries resets it.
			if (queries != null) 
			{
				return;
			}

			// Create the queries container
			Hashtable queriesTmp = new Hashtable();

			DirectoryInfo dirInfo = new DirectoryInfo(Functions.GetMetadataPath());

			if (dirInfo != null) 
			{
				DirectoryInfo[] schemeDirs = dirInfo.GetDirectories();

				foreach (DirectoryInfo schemaDir in schemeDirs)
				{
					DirectoryInfo[] classDirs = schemaDir.GetDirectories();
					foreach (DirectoryInfo classDir in classDirs)
					{
						string path = classDir.FullName + "\\queries.config";
						// Check that the file exists
						if (File.Exists(path))
						{
							// Get the class name
							string name = schemaDir.Name + "." + classDir.Name;
							name = name.ToLower();

							// Add the queries to hashtable
							try
							{
								// Read the file
								XmlDocument queryDoc = new XmlDocument();
								// Without a resolver, no external DTDs or entities are fetched.
								queryDoc.XmlResolver = null;
								queryDoc.Load(path);
								
								XmlNode docElem = queryDoc.DocumentElement;
								// Only direct "query" children of the root element are read.
								XmlNodeList queryElementList = docElem.SelectNodes("query");

								foreach (XmlNode queryElement in queryElementList) 
								{
									// Load the query
									MetadataQuery metadataQuery = new MetadataQuery();

									// Query text
									metadataQuery.QueryText = queryElement.InnerText;

									// Transaction
									metadataQuery.RequiresTransaction = false;

                                    // Identity
                                    string queryName = queryElement.Attributes["id"].Value.ToLower();

									// Only the value "true", in any case, turns transactions on. A
									// missing or other value leaves them off.
									if (queryElement.Attributes["transaction"] != null && ((queryElement.Attributes["transaction"].Value.ToLower()) == "true")) 
									{
										metadataQuery.RequiresTransaction = true;
									}

									// Default type
									metadataQuery.QueryType = MetadataQueryTypeEnum.SQLQuery;

									// Only type "sp", in any case, marks a stored procedure.
									// Anything else is plain SQL.
									if (queryElement.Attributes["type"] != null && ((queryElement.Attributes["type"].Value.ToLower()) == "sp"))
									{
										metadataQuery.QueryType = MetadataQueryTypeEnum.StoredProcedure;
									}

									// Save the object to hashtable
									queriesTmp[name + "." + queryName] = metadataQuery;
								}
							}
							catch
							{
								// On failure, no table is cached before the throw, so a later
								// call loads the queries again.
								queries = null;
								throw new Exception("Failed to load the queries for class: " + name + ", please check the file " + path);
							}
						}
					}
				}
			}

			queries = queriesTmp;
		}
	}
}
