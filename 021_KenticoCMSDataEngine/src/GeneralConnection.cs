/*
 * Runs named queries from metadata against a lazily created IDataConnection. The constructors
 * check the license, take the connection string from the "CMSConnectionString" app setting and may
 * then override it. ExecuteQuery passes to RunQuery, which looks up the MetadataQuery by name and,
 * in the four-argument form, fills the WHERE and ORDER BY placeholders. RunQuery then hands the
 * query to RunQueryObject. RunQueryObject opens the connection or starts a transaction only if
 * none is already active, so nested calls share the caller's connection and transaction.
 */
using System;
using System.Configuration;
using System.Data;
using Kentico.CMS.IDataConnectionLibrary;
using Kentico.CMS.MetadataEngine;
using Kentico.LicenseProvider;
using Microsoft.VisualBasic;

namespace Kentico.CMS.DataEngine {
    public class GeneralConnection {
        protected IDataConnection mDataConnection;
        protected string mConnectionString;
        protected int mUserID;
        protected ProviderTypeEnum mProviderType;
        public virtual IDataConnection DataConnection {
            get {
                if (mDataConnection == null)

                    mDataConnection = DataConnectionFactory.GetNewConnection();
                // The connection string is copied only while the provider's own string is empty,
                // so later changes to ConnectionString do not reach a provider that already has
                // one.
                if (mDataConnection.ConnectionString + "" == "")
                    mDataConnection.ConnectionString = ConnectionString;
                return mDataConnection;
            }
            set { mDataConnection = value; }
        }
        public virtual string ConnectionString {
            get { return mConnectionString; }
            set { mConnectionString = value; }
        }
        public virtual int UserID {
            get { return mUserID; }
            set { mUserID = value; }
        }
        public GeneralConnection() {
            LicenseManager.CheckLicenseValidity();
            mConnectionString = ConfigurationManager.AppSettings["CMSConnectionString"];
        }
        /// <summary>
        /// this() runs first, so the license check and the app-setting read happen before the given
        /// string replaces the setting.
        /// </summary>
        public GeneralConnection(string connectionString) : this() {
            ConnectionString = connectionString;
        }
        public GeneralConnection(string connectionString, int userID) : this() {
            ConnectionString = connectionString;
            UserID = userID;
        }
        public virtual DataSet ExecuteQuery(string queryName, object[,] paramsIdent) {
            return RunQuery(queryName, paramsIdent);
        }
        public virtual DataSet ExecuteQuery(string queryName, object[,] paramsIdent, string where) {
            return RunQuery(queryName, paramsIdent, where, "");
        }
        public virtual DataSet ExecuteQuery(string queryName, object[,] paramsIdent, string where, string orderBy) {
            return RunQuery(queryName, paramsIdent, where, orderBy);
        }
        /// <summary>
        /// This overload does no placeholder substitution, so the query text is sent as stored.
        /// </summary>
        protected virtual DataSet RunQuery(string queryName, object[,] paramsIdent) {
            MetadataQuery internalQuery = null;
            internalQuery = MetadataProvider.GetQuery(queryName);
            return RunQueryObject(internalQuery, paramsIdent);
        }
        protected virtual DataSet RunQuery(string queryName, object[,] paramsIdent, string where, string orderBy) {
            MetadataQuery internalQuery = null;
            internalQuery = MetadataProvider.GetQuery(queryName);
            // Blank filters become " 1 = 1 ", which matches every row, and blank ordering becomes
            // " 1 ", the first selected column. The placeholders are therefore never replaced by
            // empty text.
            if (Strings.Trim(where + "") + "" == "")
                where = " 1 = 1 ";
            if (Strings.Trim(orderBy + "") + "" == "")
                orderBy = " 1 ";
            // Only the all-upper and all-lower placeholder spellings are replaced, and the
            // comparison is case-sensitive, so "##Where##" would remain in the text.
            internalQuery.QueryText = Strings.Replace(internalQuery.QueryText, "##WHERE##", where, 1, -1, CompareMethod.Binary);
            internalQuery.QueryText = Strings.Replace(internalQuery.QueryText, "##where##", where, 1, -1, CompareMethod.Binary);
            internalQuery.QueryText = Strings.Replace(internalQuery.QueryText, "##ORDERBY##", orderBy, 1, -1, CompareMethod.Binary);
            internalQuery.QueryText = Strings.Replace(internalQuery.QueryText, "##orderby##", orderBy, 1, -1, CompareMethod.Binary);
            return RunQueryObject(internalQuery, paramsIdent);
        }
        protected virtual DataSet RunQueryObject(MetadataQuery query, object[,] paramsIdent) {
            // Open connection and begin transaction
            bool needsClosing = false;
            bool needsTransCommit = false;
            DataSet outputDataSet = null;
            // The two flags record what this call opened, so it closes or commits only that. For
            // example, if the caller already has an open connection and a transaction, neither
            // flag is set and the caller stays responsible for commit and close.
            if (!DataConnection.IsOpen()) {
                DataConnection.Open();
                needsClosing = true;
            }
            if (query.RequiresTransaction && !DataConnection.IsTransaction()) {
                DataConnection.BeginTransaction();
                needsTransCommit = true;
            }
            try {
                // Execute query
                outputDataSet = DataConnection.ExecuteQuery(query.QueryText, paramsIdent, query.QueryType);
            } catch (Exception ex) {
                // Rollback transaction, close connection and throw error
                if (query.RequiresTransaction && needsTransCommit)
                    DataConnection.RollbackTransaction();
                // Any transaction and connection this call opened are undone before the error is
                // rethrown. The new exception carries the query text and keeps the original
                // exception as its inner exception.
                if (needsClosing)
                    DataConnection.Close();
                string queryDescription = null;
                if (query == null)
                    queryDescription = ("Kentico.CMS.DataEngine.GeneralConnection.RunQueryObject: Query not found. Exception: " + ex.Message);
                else
                    queryDescription = ("Kentico.CMS.DataEngine.GeneralConnection.RunQueryObject: Query: " + query.QueryText + " caused exception: " + ex.Message);
                Exception queryException = new Exception(queryDescription, ex);
                throw queryException;
            }
            // Commit transaction and close connection
            if (query.RequiresTransaction && needsTransCommit)
                DataConnection.CommitTransaction();
            // The commit and close happen only after the query succeeded, and in the same order as
            // the error path.
            if (needsClosing)
                DataConnection.Close();
            return outputDataSet;
        }
    }
}
