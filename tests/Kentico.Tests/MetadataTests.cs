/*
 * Exercises MetadataProvider's file-based store under the metadata folder, which the constructor
 * recreates before every test. A schema written for a class becomes the columns of a DataClass
 * row. Query definitions keep their text, type and transaction flag, and settings come back in
 * lower case. A queries file that cannot be parsed raises an error naming its class. Class names
 * have two parts, such as test.article, and query names add a third; names with fewer parts throw.
 */
using System;
using System.Data;
using System.IO;
using Kentico.CMS.DataEngine;
using Kentico.CMS.MetadataEngine;
using Xunit;

namespace Kentico.Tests
{
    public class MetadataTests
    {
        /// <summary>
        /// A DataSet XSD with one table named after the class: an auto-increment int key, a string
        /// of at most 200 characters and an optional dateTime column.
        /// </summary>
        const string Schema = @"<xs:schema id=""NewDataSet"" xmlns="""" xmlns:xs=""http://www.w3.org/2001/XMLSchema"" xmlns:msdata=""urn:schemas-microsoft-com:xml-msdata"">
  <xs:element name=""NewDataSet"" msdata:IsDataSet=""true""><xs:complexType><xs:choice minOccurs=""0"" maxOccurs=""unbounded"">
    <xs:element name=""test.article""><xs:complexType><xs:sequence>
      <xs:element name=""ArticleID"" msdata:AutoIncrement=""true"" type=""xs:int"" />
      <xs:element name=""ArticleTitle""><xs:simpleType><xs:restriction base=""xs:string""><xs:maxLength value=""200"" /></xs:restriction></xs:simpleType></xs:element>
      <xs:element name=""ArticleDate"" type=""xs:dateTime"" minOccurs=""0"" />
    </xs:sequence></xs:complexType></xs:element>
  </xs:choice></xs:complexType>
  <xs:unique name=""Constraint1"" msdata:PrimaryKey=""true""><xs:selector xpath="".//test.article"" /><xs:field xpath=""ArticleID"" /></xs:unique>
  </xs:element>
</xs:schema>";

        public MetadataTests()
        {
            TestEnvironment.NewMetadataFolder();
            TestEnvironment.PassLicenseCheck();
        }

        [Fact]
        public void SchemaWrittenToTheFolderDefinesTheClassRow()
        {
            MetadataProvider.SetXMLSchema("test.article", Schema);

            // The schema is stored as metadata/test/article/schema.config, a path built from the
            // two parts of the class name.
            Assert.True(File.Exists(Path.Combine("metadata", "test", "article", "schema.config")));
            DataClass article = new DataClass("test.article");
            Assert.True(article.DataRow.Table.Columns.Contains("ArticleTitle"));
            Assert.Equal(typeof(DateTime), article.DataRow.Table.Columns["ArticleDate"].DataType);
            // A new DataClass row holds no values yet, so GetValue returns null rather than an
            // empty string.
            Assert.Null(article.GetValue("ArticleTitle"));

            // The form definition is derived from the stored schema, so it carries the schema's
            // column names.
            string form = MetadataProvider.GetFormXMLFromSchema("test.article").OuterXml;
            Assert.Contains("ArticleTitle", form);
            // A class name of only one part throws instead of returning null.
            Assert.Throws<Exception>(() => MetadataProvider.GetXmlSchema("article"));
        }

        [Fact]
        public void QueriesAreStoredPerClassWithTheirTypeAndTransaction()
        {
            MetadataProvider.SetQuery("test.article.select", new MetadataQuery { QueryText = "SELECT * FROM Test_Article WHERE ArticleID = @ID" });
            MetadataProvider.SetQuery("test.article.archive", new MetadataQuery { QueryText = "Proc_Test_Archive", QueryType = MetadataQueryTypeEnum.StoredProcedure, RequiresTransaction = true });

            // Lookup ignores case: the upper-case name finds the query stored in lower case.
            MetadataQuery select = MetadataProvider.GetQuery("TEST.ARTICLE.SELECT");
            Assert.Equal("SELECT * FROM Test_Article WHERE ArticleID = @ID", select.QueryText);
            // With QueryType left unset, a query is stored as SQLQuery and without a transaction.
            Assert.Equal(MetadataQueryTypeEnum.SQLQuery, select.QueryType);
            Assert.False(select.RequiresTransaction);
            MetadataQuery archive = MetadataProvider.GetQuery("test.article.archive");
            Assert.Equal(MetadataQueryTypeEnum.StoredProcedure, archive.QueryType);
            Assert.True(archive.RequiresTransaction);

            // An unknown query in a known class gives null, while a name without its class part
            // throws.
            Assert.Null(MetadataProvider.GetQuery("test.article.missing"));
            Assert.Throws<Exception>(() => MetadataProvider.GetQuery("article.select"));
        }

        [Fact]
        public void SettingsAreReadBackPerClassInLowerCase()
        {
            MetadataProvider.SetSettingsValue("test.article", "UseVersioning", "True");
            MetadataProvider.SetSettingsValue("test.article", "DisplayName", "Article");
            // Setting keys ignore case, so this overwrites DisplayName; values are returned in
            // lower case, so "True" reads back as "true".
            MetadataProvider.SetSettingsValue("test.article", "displayname", "News Article");

            Assert.Equal("true", MetadataProvider.GetSettingsValue("test.article", "useversioning"));
            Assert.Equal("news article", MetadataProvider.GetSettingsValue("Test.Article", "DisplayName"));
            // A missing setting reads as an empty string, not null.
            Assert.Equal("", MetadataProvider.GetSettingsValue("test.article", "missing"));
        }

        [Fact]
        public void BrokenQueriesFileIsReported()
        {
            Directory.CreateDirectory(Path.Combine("metadata", "test", "broken"));
            // The file stops after an opening tag, so it is not well-formed XML.
            File.WriteAllText(Path.Combine("metadata", "test", "broken", "queries.config"), "<queries><query>");

            Exception ex = Assert.Throws<Exception>(() => MetadataProvider.GetQuery("test.broken.select"));
            Assert.Contains("test.broken", ex.Message);
        }
    }
}
