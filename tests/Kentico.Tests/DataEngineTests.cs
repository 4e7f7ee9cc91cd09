/*
 * Checks how GeneralConnection runs named metadata queries. Each test stores query definitions
 * through MetadataProvider and runs them through a GeneralConnection whose DataConnection has been
 * replaced by a recording provider. It then compares the ordered list of provider calls, so the
 * asserts fix both the query text the engine builds and the open, transaction and close steps
 * around it. The constructor resets the metadata folder and the licence flag before every test,
 * because xUnit builds a new instance of the class for each test.
 */
using System;
using System.Collections.Generic;
using System.Data;
using Kentico.CMS.DataEngine;
using Kentico.CMS.IDataConnectionLibrary;
using Kentico.CMS.MetadataEngine;
using Xunit;

namespace Kentico.Tests
{
    public class DataEngineTests
    {
        /// <summary>
        /// Records what the engine hands to a provider; fails the queries that contain "FAIL".
        /// </summary>
        class RecordingConnection : IDataConnection
        {
            /// <summary>
            /// Every provider call appends one entry, with query calls written as "&lt;type&gt;:
            /// &lt;text&gt;", so the order of connection, transaction and query steps can be
            /// compared as one list.
            /// </summary>
            public List<string> Calls = new List<string>();
            bool open, transaction;
            public IDbConnection NativeConnection { get; set; }
            public string ConnectionString { get; set; }
            public DataSet ExecuteQuery(string queryText, object[,] queryParams, MetadataQueryTypeEnum queryType)
            {
                Calls.Add(queryType + ": " + queryText);
                // Any query text containing FAIL throws, which is how the transaction test reaches
                // the rollback path.
                if (queryText.Contains("FAIL")) throw new InvalidOperationException("no such table");
                return new DataSet();
            }
            public bool IsOpen() { return open; }
            public void Open() { open = true; Calls.Add("open"); }
            public void Close() { open = false; Calls.Add("close"); }
            public void BeginTransaction() { transaction = true; Calls.Add("begin"); }
            public void CommitTransaction() { transaction = false; Calls.Add("commit"); }
            public void RollbackTransaction() { transaction = false; Calls.Add("rollback"); }
            public bool IsTransaction() { return transaction; }
            public object GetBlobType() { return SqlDbType.Image; }
        }

        /// <summary>
        /// Assigned to connection.DataConnection in the constructor, so every query of a test lands
        /// in this one Calls list.
        /// </summary>
        readonly RecordingConnection provider = new RecordingConnection();
        readonly GeneralConnection connection;

        public DataEngineTests()
        {
            TestEnvironment.NewMetadataFolder();
            TestEnvironment.PassLicenseCheck();
            connection = new GeneralConnection("Data Source=test");
            connection.DataConnection = provider;
        }

        [Fact]
        public void WhereAndOrderByAreSubstitutedIntoTheQuery()
        {
            MetadataProvider.SetQuery("test.article.selectall", new MetadataQuery { QueryText = "SELECT * FROM A WHERE ##WHERE## ORDER BY ##ORDERBY##" });

            // Three cases. When both clauses are given, both are substituted. An empty WHERE
            // becomes " 1 = 1 " and a null ORDER BY becomes " 1 ", which keeps the SQL valid. When
            // neither argument is passed, the ##WHERE## and ##ORDERBY## markers stay as they are.
            connection.ExecuteQuery("test.article.selectall", null, "ArticleID > 2", "ArticleTitle");
            connection.ExecuteQuery("test.article.selectall", null, "", null);
            connection.ExecuteQuery("test.article.selectall", null);

            // Each query opens and closes the connection around itself, and no transaction is
            // begun because these queries do not require one.
            Assert.Equal(new[] {
                "open", "SQLQuery: SELECT * FROM A WHERE ArticleID > 2 ORDER BY ArticleTitle", "close",
                "open", "SQLQuery: SELECT * FROM A WHERE  1 = 1  ORDER BY  1 ", "close",
                "open", "SQLQuery: SELECT * FROM A WHERE ##WHERE## ORDER BY ##ORDERBY##", "close" }, provider.Calls);
            // The string given to the GeneralConnection constructor is expected on the provider
            // assigned afterwards, so assigning DataConnection has to pass it on.
            Assert.Equal("Data Source=test", provider.ConnectionString);
        }

        [Fact]
        public void TransactionQueriesCommitOrRollBack()
        {
            MetadataProvider.SetQuery("test.article.archive", new MetadataQuery { QueryText = "Proc_Archive", QueryType = MetadataQueryTypeEnum.StoredProcedure, RequiresTransaction = true });
            MetadataProvider.SetQuery("test.article.broken", new MetadataQuery { QueryText = "DELETE FROM FAIL", RequiresTransaction = true });

            // The stored procedure runs between begin and commit and is recorded with the
            // StoredProcedure type.
            connection.ExecuteQuery("test.article.archive", null);
            // The provider's InvalidOperationException comes back as a plain Exception whose
            // message names the query text and the inner message, after rollback and close have
            // run.
            Exception ex = Assert.Throws<Exception>(() => connection.ExecuteQuery("test.article.broken", null));

            Assert.Equal(new[] { "open", "begin", "StoredProcedure: Proc_Archive", "commit", "close",
                "open", "begin", "SQLQuery: DELETE FROM FAIL", "rollback", "close" }, provider.Calls);
            Assert.Contains("Query: DELETE FROM FAIL caused exception: no such table", ex.Message);
        }

        [Fact]
        public void FactoryLoadsTheProviderThatTheSettingNames()
        {
            // GetNewConnection takes no argument, so the provider type is chosen by configuration;
            // here it must resolve to the OLE DB DataConnection.
            IDataConnection named = DataConnectionFactory.GetNewConnection();
            Assert.Equal("Kentico.CMS.DataProviderOLEDB.DataConnection", named.GetType().FullName);

            // With no DataConnection assigned, GeneralConnection creates the same provider type
            // itself and hands it the connection string.
            GeneralConnection plain = new GeneralConnection("Provider=none");
            Assert.IsType<Kentico.CMS.DataProviderOLEDB.DataConnection>(plain.DataConnection);
            Assert.Equal("Provider=none", plain.DataConnection.ConnectionString);
        }
    }
}
