/*
 * Builds the basic SQL statements for an 'app.class' name from files under the metadata folder.
 * GetQuery loads the class's schema.config, takes the primary key column from GetPKName and the
 * column elements from GetAttributeNodes, and reads the "tablename" setting through
 * MetadataProvider.GetSettingsValue. It then builds the text for the requested BasicQueriesEnum
 * case. Every result is marked as a plain SQL query, and only the insert statement requires a
 * transaction. Values are passed as @-named parameters that the caller must supply.
 */
using System;
using System.Xml;

namespace Kentico.CMS.MetadataEngine
{

    /// <summary>
    /// Provider for SQL queries generation
    /// </summary>
    public class QueryGenerator
    {
        #region "QueryProvider methods"


        /// <summary>
        /// Returns the generated query of the given type for the class
        /// </summary>
        /// <param name="className">Class name in format 'app.class'</param>
        /// <param name="queryType">Type of the requested query</param>
        public static MetadataQuery GetQuery(string className, BasicQueriesEnum queryType)
        {
            MetadataQuery newQuery = new MetadataQuery();
            string query = null;
            XmlDocument schema = new XmlDocument();
            string pkName = null;
            string tableName = null;
            XmlNodeList attrNodes = null;
            XmlNode attrNode = null;
            string whereClause = null;

            // Namespace manager
            XmlNamespaceManager nsmgr = null;
            // The xs and msdata prefixes must be registered on the schema's name table before any
            // XPath that uses them can run.
            nsmgr = new XmlNamespaceManager(schema.NameTable);
            nsmgr.AddNamespace("xs", "http://www.w3.org/2001/XMLSchema");
            nsmgr.AddNamespace("msdata", "urn:schemas-microsoft-com:xml-msdata");            

            // Load the class schema
            schema.Load(Functions.GetMetadataPath() + "\\" + className.Split('.')[0] + "\\" + className.Split('.')[1] + "\\schema.config");
            // When the schema marks no primary key, this is an empty string, so no column matches
            // it and the insert and update lists include every column.
            pkName = GetPKName(schema);
            // The settings cache lowercases stored values, so the table name comes back in lower
            // case; a missing setting yields an empty string.
            tableName = MetadataProvider.GetSettingsValue(className, "tablename");
            attrNodes = GetAttributeNodes(schema);

            // Build the query
            newQuery.QueryType = MetadataQueryTypeEnum.SQLQuery;

            // A query type not listed here leaves the text null.
            switch (queryType)
            {
                case BasicQueriesEnum.SelectQuery:
                    // Select and delete take the key value as @ID, not as a parameter named after
                    // the key column.
                    query = "SELECT * FROM [" + tableName + "] WHERE [" + pkName + "] = @ID ";
                    newQuery.RequiresTransaction = false;
                    break;

                case BasicQueriesEnum.InsertQuery:

                    query = "INSERT INTO [" + tableName + "] (";
                    foreach (XmlNode node in attrNodes)
                    {
                        attrNode = node;

                        // The primary key is left out of the column list (compared
                        // case-insensitively); its new value is read back by the trailing
                        // @@identity select.
                        if (attrNode.Attributes["name"].Value.ToLower() != pkName.ToLower())
                        {
                            query = query + " [" + attrNode.Attributes["name"].Value + "],";
                        }
                    }

                    if ((query + "") != "")
                    {
                        // Cuts the trailing comma. For example, with key ID and columns Name and
                        // Price, the text is now "INSERT INTO [t] ( [Name], [Price]".
                        query = query.Substring(0, query.Length - 1);
                    }

                    query += " ) VALUES ( ";

                    foreach (XmlNode node in attrNodes)
                    {
                        attrNode = node;

                        if (attrNode.Attributes["name"].Value.ToLower() != pkName.ToLower())
                        {
                            query = query + " @" + attrNode.Attributes["name"].Value + ",";
                        }
                    }

                    if ((query + "") != "")
                    {
                        query = query.Substring(0, query.Length - 1);
                    }

                    // Continuing the example: "... VALUES (  @Name, @Price); SELECT @@identity AS
                    // [ID] ", so the new key comes back as a column named after the key.
                    query = query + "); SELECT @@identity AS [" + pkName + "] ";
                    newQuery.RequiresTransaction = true;
                    break;

                case BasicQueriesEnum.UpdateQuery:

                    query = "UPDATE [" + tableName + "] SET ";

                    foreach (XmlNode node in attrNodes)
                    {
                        attrNode = node;

                        if (attrNode.Attributes["name"].Value.ToLower() != pkName.ToLower())
                        {
                            // Each non-key column is set from a parameter with the same name, for
                            // example "[Name] = @Name".
                            query = query + " [" + attrNode.Attributes["name"].Value + "] = @" + attrNode.Attributes["name"].Value + ",";
                        }
                    }

                    if ((query + "") != "")
                    {
                        query = query.Substring(0, query.Length - 1);
                    }

                    // Unlike select and delete, the update expects the key value in a parameter
                    // named after the key column, for example @ID for key ID.
                    query = query + " WHERE [" + pkName + "] = @" + pkName + "";

                    newQuery.RequiresTransaction = false;
                    break;

                case BasicQueriesEnum.DeleteQuery:
                    query = "DELETE FROM [" + tableName + "] WHERE [" + pkName + "] = @ID";
                    newQuery.RequiresTransaction = false;
                    break;

                case BasicQueriesEnum.SelectByPathQuery:
                    // The ##WHERE## and ##ORDERBY## markers are left in the text for the caller to
                    // replace; single quotes in the class name are doubled so it stays one SQL
                    // literal.
                    query = "SELECT view_cms_tree_joined.*, [" + tableName + "].*  FROM view_cms_tree_joined "
                          + " INNER JOIN [" + tableName + "] ON view_cms_tree_joined.foreignkeyvalue = [" + tableName + "].[" + pkName + "]"
                          + " WHERE (##WHERE##) AND classname = '" + className.Replace("'", "''") + "' ORDER BY ##ORDERBY## ";
                    newQuery.RequiresTransaction = false;
                    break;

                case BasicQueriesEnum.SearchTreeQuery:
                    foreach (XmlNode node in attrNodes)
                    {
                        attrNode = node;

                        // Only non-key columns whose simpleType restriction has base xs:string are
                        // searched; a column typed directly with a type attribute is not matched.
                        if ((attrNode.Attributes["name"].Value.ToLower() != pkName.ToLower()) & (attrNode.SelectSingleNode("xs:simpleType/xs:restriction[@base='xs:string']", nsmgr) != null))
                        {
                            // Each match appends a clause such as "[Name] Like N'%'+ @Expression +
                            // N'%' OR".
                            whereClause = whereClause + " [" + attrNode.Attributes["name"].Value + "] Like N'%'+ @Expression + N'%' OR";
                        }
                    }


                    if ((whereClause != null) && ((whereClause + "") != ""))
                    {
                        // Removes the final "OR" (two characters) so the OR-chain ends cleanly.
                        whereClause = whereClause.Substring(0, whereClause.Length - 2);

                        query = "SELECT view_cms_tree_joined.*, view_cms_tree_joined.NodeName AS SearchResultName "
                              + " FROM view_cms_tree_joined "
                              + " INNER JOIN [" +tableName+ "] ON [" + tableName + "].[" + pkName + "] = view_cms_tree_joined.foreignkeyvalue " 
                              + " WHERE IDPath LIKE @IDPath "
                              + " AND classname = '"+ className.Replace("'", "''") +"' AND ( " + whereClause + " ) ";
                    }
                    else
                    {
                        // With no searchable string columns, the caller gets empty query text
                        // instead of SQL.
                        query = "";
                    }

                    newQuery.RequiresTransaction = false;
                    break;
            }

            newQuery.QueryText = query;

            return newQuery;
        }


        /// <summary>
        /// Returns the PK name
        /// </summary>
        /// <param name="schema">Class XML schema</param>
        private static string GetPKName(XmlDocument schema)
        {
            // Namespace manager
            XmlNamespaceManager nsmgr = null;
            nsmgr = new XmlNamespaceManager(schema.NameTable);
            nsmgr.AddNamespace("xs", "http://www.w3.org/2001/XMLSchema");
            nsmgr.AddNamespace("msdata", "urn:schemas-microsoft-com:xml-msdata");

            // Reads the xpath attribute of the field under the unique constraint flagged
            // msdata:PrimaryKey, which names the key column.
            XmlNode pkNode = schema.SelectSingleNode("/xs:schema/xs:element/xs:unique[@msdata:PrimaryKey='true']/xs:field", nsmgr);
            if ((pkNode != null) && (pkNode.Attributes["xpath"] != null))
            {
                return pkNode.Attributes["xpath"].Value;
            }
            return "";
        }


        /// <summary>
        /// Returns attribute nodes
        /// </summary>
        /// <param name="schema">Class XML schema</param>
        private static XmlNodeList GetAttributeNodes(XmlDocument schema)
        {
            // Namespace manager
            XmlNamespaceManager nsmgr = null;
            nsmgr = new XmlNamespaceManager(schema.NameTable);
            nsmgr.AddNamespace("xs", "http://www.w3.org/2001/XMLSchema");
            nsmgr.AddNamespace("msdata", "urn:schemas-microsoft-com:xml-msdata");

           // Selects the column elements in the schema's per-row sequence, in document order,
           // which sets the column order of the insert and update lists.
           return schema.SelectNodes("/xs:schema/xs:element/xs:complexType/xs:choice/xs:element/xs:complexType/xs:sequence/xs:element", nsmgr);
        }

        #endregion
    }
}
