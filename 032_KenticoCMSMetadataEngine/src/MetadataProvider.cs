using System;
using System.Xml;
using System.Xml.Xsl;
using System.IO;

namespace Kentico.CMS.MetadataEngine
{
    /// <summary>
    /// Provider for metadata objects (queries, transformations)
    /// </summary>
    public class MetadataProvider
    {
        #region "Methods"

        /// <summary>
        /// Clears all metadata
        /// </summary>
        public static void ClearMetadata()
        {
            // Every cache is dropped after any write, so the next read reloads all classes from
            // disk.
            QueryProvider.ClearQueries();
            XMLSchemaProvider.ClearSchemes();
            SettingsProvider.ClearSettings();
            TransformationProvider.ClearTransformations();
        }


        /// <summary>
        /// Sets the settings value
        /// </summary>
        /// <param name="className">Class name in format 'app.class'</param>
        /// <param name="key">Key name</param>
        /// <param name="value">Value for the key</param>
        public static void SetSettingsValue(string className, string key, string value)
        {
            XmlDocument doc = new XmlDocument();
            XmlNode node = null;

            // Build the file path
            string aspxFile = Functions.GetMetadataPath() + "\\" + className.Split('.')[0] + "\\" + className.Split('.')[1] + "\\settings.config";
            

            // Check if the file already exists
            if (!System.IO.File.Exists(aspxFile))
            {
                // Create the directories if not exist
                EnsureApplicationFolder(className.Split('.')[0]);
                EnsureClassFolder(className);

                // A new file starts with an empty settings root so the append below has a document
                // element.
                doc.LoadXml("<settings></settings>");
            }
            else
            {
                doc.Load(aspxFile);
            }

            // Select the settings node
            node = doc.SelectSingleNode("/settings/add[@key='" + key.ToLower() + "']");
            if (node == null)
            {
                node = doc.CreateNode(XmlNodeType.Element, "", "add", "");

                node.Attributes.Append(doc.CreateAttribute("", "key", ""));
                node.Attributes["key"].Value = key.ToLower();

                node.Attributes.Append(doc.CreateAttribute("", "value", ""));

                doc.DocumentElement.AppendChild(node);
            }
            // The value is stored with its original case, although reading through
            // SettingsProvider lowercases it.
            node.Attributes["value"].Value = value;

            // Save the file
            doc.Save(aspxFile);

            // Clear cached metadata
            ClearMetadata();
        }


        /// <summary>
        /// Gets the metadata query
        /// </summary>
        /// <param name="queryName">Query name</param>
        public static MetadataQuery GetQuery(string queryName)
        {
            // Check if null
            if (queryName == null)
            {
                throw new Exception("No QueryName value specified.");
            }

            // Check if correct format
            if (queryName.Split('.').GetUpperBound(0) != 2)
            {
                throw new Exception("Invalid QueryName format '" + queryName + "'. It should be in format 'application_name.class_name.query_name'.");
            }

            return QueryProvider.GetQuery(queryName);
        }


        /// <summary>
        /// Sets the metadata query
        /// </summary>
        /// <param name="queryName">Query name</param>
        /// <param name="query">Query object</param>
        public static void SetQuery(string queryName, MetadataQuery query)
        {
            // Build the file path
            string aspxFile = null;
            XmlDocument doc = new XmlDocument();
            XmlNode node = null;
            string queryNameLower = null;

            // Check if null
            if (queryName == null)
            {
                throw new Exception("No QueryName value specified.");
            }

            // Build the file path
            aspxFile = Functions.GetMetadataPath() + "\\" + queryName.Split('.')[0] + "\\" + queryName.Split('.')[1] + "\\queries.config";

            // Get the query name part
            queryNameLower = queryName.Split('.')[2].ToLower();

            // Check if the file already exists
            if (!System.IO.File.Exists(aspxFile))
            {
                // Create the directories if not exist
                EnsureApplicationFolder(queryName.Split('.')[0]);
                EnsureClassFolder(queryName.Split('.')[0] + "." + queryName.Split('.')[1]);

                doc.LoadXml("<queries></queries>");
            }
            else
            {
                doc.Load(aspxFile);
            }

            // Select the query node
            node = doc.SelectSingleNode("/queries/query[@id='" + queryNameLower + "']");
            if (node == null)
            {
                node = doc.CreateElement("query");
                doc.DocumentElement.AppendChild(node);

                node.Attributes.Append(doc.CreateAttribute("id"));
                node.Attributes["id"].Value = queryNameLower;
            }

            // Store the query text
            node.InnerText = query.QueryText;

            // Ensure the attribures
            if (node.Attributes["type"] == null)
            {
                node.Attributes.Append(doc.CreateAttribute("type"));
            }
            if (node.Attributes["transaction"] == null)
            {
                node.Attributes.Append(doc.CreateAttribute("transaction"));
            }

            // Store the attributes
            if (query.QueryType == MetadataQueryTypeEnum.StoredProcedure)
            {
                node.Attributes["type"].Value = "sp";
            }
            else
            {
                node.Attributes["type"].Value = "query";
            }
            if (query.RequiresTransaction)
            {
                node.Attributes["transaction"].Value = "true";
            }
            else
            {
                node.Attributes["transaction"].Value = "false";
            }

            // Save the file
            doc.Save(aspxFile);

            // Clear cached metadata
            ClearMetadata();
        }


        /// <summary>
        /// Gets the transformations
        /// </summary>
        /// <param name="transformationName">Transformation name</param>
        public static System.Xml.Xsl.XslTransform GetTransformation(string transformationName)
        {
            if (transformationName == null)
            {
                throw new Exception("No TransformationName specified.");
            }
            // Check if correct format
            if ((transformationName.Split('.').GetUpperBound(0) == 0) || (transformationName.Split('.').GetUpperBound(0) == 1))
            {
                throw new Exception("Invalid format of TransformationName '" + transformationName + "'. The value must be in format 'application_name.class_name.transformation_name'.");
            }

            // Try to get the standard transformation
            XslTransform transform = TransformationProvider.GetTransformation(transformationName);
            if (transform != null)
            {
                return transform;
            }
            else
            {
                // Transformation of multiple levels
                if (transformationName.LastIndexOf("_") > transformationName.LastIndexOf("."))
                {
                    string parentTransform = transformationName.Substring(0, transformationName.LastIndexOf("_"));
                    return TransformationProvider.GetTransformation(parentTransform);
                }
                else
                {
                    return null;
                }
            }
        }


        /// <summary>
        /// Gets the metadata XML schema
        /// </summary>
        /// <param name="className">Class name</param>
        public static System.Xml.XmlNodeReader GetXmlSchema(string className)
        {
            // Try to get the schema from the XML file
            if (className == null)
            {
                throw new Exception("No ClassName value specified.");
            }
            // At least two parts are required; extra parts are accepted.
            if (className.Split('.').GetUpperBound(0) < 1)
            {
                throw new Exception("Invalid format of ClassName value '" + className + "'. The ClassName format is 'application_name.class_name'.");
            }

            return XMLSchemaProvider.GetXMLSchema(className);
        }


        /// <summary>
        /// Sets the metadata XML schema
        /// </summary>
        /// <param name="className">Class name</param>
        /// <param name="xmlSchema">XML schema</param>
        public static void SetXMLSchema(string className, string xmlSchema)
        {
            string appName = null;
            string clName = null;
            if (className == null)
            {
                throw new Exception("No ClassName specified.");
            }

            // Check if correct format
            if (className.Split('.').GetUpperBound(0) < 1)
            {
                throw new Exception("Invalid format of ClassName value '" + className + "'. The format is 'application_name.class_name'.");
            }

            // Calculate paths
            appName = className.Split('.')[0];
            clName = className.Split('.')[1];            

            // Check if the folders exist
            EnsureApplicationFolder(appName);
            EnsureClassFolder(className);

            // Set the XML schema
            XmlDocument doc = new XmlDocument();
            // No resolver is set, so external DTDs and entities are not fetched while parsing the
            // supplied schema.
            doc.XmlResolver = null;
            doc.LoadXml(xmlSchema);
            doc.Save(Functions.GetMetadataPath() + "\\" + appName + "\\" + clName + "\\schema.config");

            // Clear cached metadata
            ClearMetadata();
        }


        /// <summary>
        /// Gets the settings value
        /// </summary>
        /// <param name="className">Class name in format 'app.class'</param>
        /// <param name="key">Key name</param>
        public static string GetSettingsValue(string className, string key)
        {
            if (className == null)
            {
                throw new Exception("No ClassName value specified.");
            }
            // Check if correct format
            if (className.Split('.').GetUpperBound(0) < 1)
            {
                throw new Exception("Invalid ClassName value format '" + className + "'. The format is 'application_name.class_name'.");
            }

            // key is appended as given; SettingsProvider lowercases the combined key before
            // lookup.
            return SettingsProvider.GetSettingsValue(className + "." + key);
        }


        /// <summary>
        /// Gets the form XML from the class XML schema
        /// </summary>
        /// <param name="className">Class name</param>
        public static XmlDocument GetFormXMLFromSchema(string className)
        {
            XmlDocument schema = new XmlDocument();
            XmlNamespaceManager nsmgr = null;
            XmlNodeList attrNodes = null;
            XmlNode attrNode = null;
            XmlDocument frm = new XmlDocument();
            XmlNode xfield = null;
            XmlNode pkNode = null;
            string pkName = null;

            // Check the class name
            if (className == null)
            {
                throw new Exception("No ClassName value specified.");
            }
            // Check if correct format
            if (className.Split('.').GetUpperBound(0) < 1)
            {
                throw new Exception("Invalid ClassName value format '" + className + "'. The format is 'application_name.class_name'.");
            }

            // Empty root node
            frm.LoadXml("<form></form>");

            // Reads the schema file directly, not through the cache, so a missing schema.config
            // throws here.
            schema.Load(Functions.GetMetadataPath() + "\\" + className.Split('.')[0] + "\\" + className.Split('.')[1] + "\\schema.config");
            nsmgr = new XmlNamespaceManager(schema.NameTable);
            nsmgr.AddNamespace("xs", "http://www.w3.org/2001/XMLSchema");
            nsmgr.AddNamespace("msdata", "urn:schemas-microsoft-com:xml-msdata");

            // Get the pk name
            pkNode = schema.SelectSingleNode("/xs:schema/xs:element/xs:unique[@msdata:PrimaryKey='true']/xs:field", nsmgr);
            if ((pkNode != null) && (pkNode.Attributes["xpath"] != null))
            {
                pkName = pkNode.Attributes["xpath"].Value;
            }
            else
            {
                // Use something to be different
                pkName = "###NOTSET###";
            }

            // Column elements in the DataSet-style nesting; each becomes one form field in
            // document order.
            attrNodes = schema.SelectNodes("/xs:schema/xs:element/xs:complexType/xs:choice/xs:element/xs:complexType/xs:sequence/xs:element", nsmgr);
            foreach (XmlNode node in attrNodes)
            {
                attrNode = node;

                // Create the field node
                xfield = frm.CreateNode(XmlNodeType.Element, "", "field", "");
                frm.DocumentElement.AppendChild(xfield);
                // Set the default values
                SetAttribute(frm, xfield, "column", attrNode.Attributes["name"].Value);
                SetAttribute(frm, xfield, "fieldcaption", attrNode.Attributes["name"].Value);
                SetAttribute(frm, xfield, "visible", "true");

                // Get the old data type

                string oldDataType = null;
                if (attrNode.Attributes["type"] != null)
                {
                    // Type names are lowercased, so "xs:dateTime" matches the "xs:datetime" case
                    // below.
                    oldDataType = attrNode.Attributes["type"].Value.ToLower();
                }
                else if (attrNode.SelectSingleNode("xs:simpleType/xs:restriction/@base", nsmgr) != null)
                {
                    oldDataType = attrNode.SelectSingleNode("xs:simpleType/xs:restriction/@base", nsmgr).Value.ToLower();
                }
                // A null type (neither a type attribute nor a restriction base) falls to the
                // default text branch.
                switch (oldDataType)
                {
                    case "xs:double":
                        // Double
                        SetAttribute(frm, xfield, "columntype", "double");
                        SetAttribute(frm, xfield, "fieldtype", "textbox");
                        break;

                    case "xs:int":
                        // Integer
                        SetAttribute(frm, xfield, "columntype", "integer");
                        SetAttribute(frm, xfield, "fieldtype", "textbox");
                        break;

                    case "xs:boolean":
                        // Boolean
                        SetAttribute(frm, xfield, "columntype", "boolean");
                        SetAttribute(frm, xfield, "fieldtype", "checkbox");
                        break;

                    case "xs:datetime":
                        // DateTime
                        SetAttribute(frm, xfield, "columntype", "datetime");
                        SetAttribute(frm, xfield, "fieldtype", "calendar");
                        break;

                    default:
                        // Text
                        // Check if long text
                        if (attrNode.SelectSingleNode("xs:simpleType/xs:restriction/xs:maxLength[@value='1073741823']", nsmgr) != null)
                        {
                            SetAttribute(frm, xfield, "columntype", "longtext");
                            SetAttribute(frm, xfield, "fieldtype", "textarea");
                        }
                        else
                        {
                            SetAttribute(frm, xfield, "columntype", "text");
                            SetAttribute(frm, xfield, "fieldtype", "textbox");
                            if (attrNode.SelectSingleNode("xs:simpleType/xs:restriction/xs:maxLength/@value", nsmgr) != null)
                            {
                                SetAttribute(frm, xfield, "columnsize", attrNode.SelectSingleNode("xs:simpleType/xs:restriction/xs:maxLength/@value", nsmgr).Value);
                            }
                        }
                        break;
                }

                // Check if empty
                if ((attrNode.Attributes["minOccurs"] != null) && (attrNode.Attributes["minOccurs"].Value == "0"))
                {
                    SetAttribute(frm, xfield, "allowempty", "true");
                }
                else
                {
                    SetAttribute(frm, xfield, "allowempty", "false");
                }

                // PK column
                if (pkName == xfield.Attributes["column"].Value)
                {
                    // Key columns are always shown as a read-only label and are never empty,
                    // overriding the earlier settings.
                    SetAttribute(frm, xfield, "isPK", "true");
                    // Disable empty and enforce label
                    SetAttribute(frm, xfield, "allowempty", "false");
                    SetAttribute(frm, xfield, "fieldtype", "label");
                }
            }

            return frm;
        }


        /// <summary>
        /// Ensures the application folder.
        /// </summary>
        /// <param name="applicationName">Application name</param>
        protected static void EnsureApplicationFolder(string applicationName)
        {
            // Check if not exists
            string applicationPath = Functions.GetMetadataPath() + "\\" + applicationName;
            
            if (!Directory.Exists(applicationPath))
            {
                Kentico.DirectoryUtilities.DirectoryHelper.CreateDirectory(applicationPath);
            }
        }


        /// <summary>
        /// Ensures the folder for specified class
        /// </summary>
        /// <param name="className">Class name</param>
        protected static void EnsureClassFolder(string className)
        {
            // Check if not exists
            string classPath = Functions.GetMetadataPath() + "\\" + className.Replace(".", @"\");
            if (!Directory.Exists(classPath))
            {
                Kentico.DirectoryUtilities.DirectoryHelper.CreateDirectory(classPath);
            }
        }


        /// <summary>
        /// Sets or adds the XML attribute
        /// </summary>
        /// <param name="xml">XML</param>
        /// <param name="fieldNode">Node to set</param>
        /// <param name="attributeName">Name of the attribute</param>
        /// <param name="value">Value of the attribute</param>
        protected static void SetAttribute(XmlDocument xml, XmlNode fieldNode, string attributeName, string value)
        {
            if (fieldNode.Attributes[attributeName] == null)
            {
                // Adds the attribute only the first time, so repeated calls overwrite the value
                // instead of duplicating it.
                fieldNode.Attributes.Append(xml.CreateAttribute("", attributeName, ""));
            }
            fieldNode.Attributes[attributeName].Value = value;
        }

        #endregion


        #region "Properties"


        /// <summary>
        /// Returns the metadata root folder path
        /// </summary>
        public static string GetMetadataPath()
        {
            return Functions.GetMetadataPath();
        }

        #endregion
    }
}
