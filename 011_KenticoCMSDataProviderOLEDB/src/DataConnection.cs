using System;
using System.Data;
using System.Data.OleDb;
using Kentico.CMS.IDataConnectionLibrary;
using Kentico.CMS.MetadataEngine;

namespace Kentico.CMS.DataProviderOLEDB
{
    /// <summary>
    /// Data connection class.
    /// </summary>
    public class DataConnection : IDataConnection
    {
        #region "Private members"

        /// <summary>
        /// OleDb connection.
        /// </summary>
        protected OleDbConnection mNativeConnection = null;

        /// <summary>
        /// Connection string.
        /// </summary>
        protected string mConnectionString = null;

        /// <summary>
        /// Sql transaction.
        /// </summary>
        protected OleDbTransaction mSqlTransaction = null;

        #endregion


        #region "Properties"

        /// <summary>
        /// Native sql connection.
        /// </summary>
        public virtual IDbConnection NativeConnection
        {
            get
            {
                // Created lazily without a connection string; Open assigns it just before opening.
                if (mNativeConnection == null)
                {
                    mNativeConnection = new OleDbConnection();
                }
                return mNativeConnection;
            }
            set
            {
                // The cast throws InvalidCastException for any connection that is not an
                // OleDbConnection.
                mNativeConnection = (OleDbConnection)value;
            }
        }


        /// <summary>
        /// Connection string.
        /// </summary>
        public virtual string ConnectionString
        {
            get
            {
                return mConnectionString;
            }
            set
            {
                mConnectionString = value;
            }
        }

        #endregion


        #region "Connection methods"

        /// <summary>
        /// Executes SQL query.
        /// </summary>
        /// <param name="queryText">SQL query text</param>
        /// <param name="queryParams">Query parameters</param>
        /// <param name="queryType">Type of the query</param>
        public virtual DataSet ExecuteQuery(string queryText, object[,] queryParams, MetadataQueryTypeEnum queryType)
        {
            OleDbCommand cmd = new OleDbCommand();
            int index = 0;

            OleDbDataAdapter adapter = new OleDbDataAdapter();
            DataSet ds = new DataSet();

            cmd.CommandText = queryText;
            cmd.CommandType = CommandType.Text;

            // If query has parameters	
            if (queryParams != null)
            {
                index = queryParams.GetLowerBound(0);
                for (; index <= queryParams.GetUpperBound(0); index++)
                {
                    // Each row holds a name in column 0 and a value in column 1. OLE DB binds
                    // parameters by position, not by name, so row order must match the placeholder
                    // order in the query text.
                    cmd.Parameters.Add(Convert.ToString(queryParams.GetValue(index, 0)), queryParams[index, 1]);
                }
            }

            // Prepare the adapter
            cmd.Connection = (OleDbConnection)NativeConnection;
            cmd.Transaction = mSqlTransaction;
            adapter.SelectCommand = cmd;

            // If connection is not open, open it
            if (!IsOpen())
            {
                Open();
                try
                {
                    adapter.Fill(ds);
                }
                finally
                {
                    // The connection opened above is closed even if Fill throws.
                    Close();
                }
            }
            else
            {
                adapter.Fill(ds);
            }

            return ds;
        }


        /// <summary>
        /// Returns TRUE if connection is open.
        /// </summary>
        public virtual bool IsOpen()
        {
            return (NativeConnection.State == ConnectionState.Open);
        }


        /// <summary>
        /// Opens connection.
        /// </summary>
        public virtual void Open()
        {
            // The connection string is copied on every open, so a change to ConnectionString takes
            // effect at the next Open.
            NativeConnection.ConnectionString = ConnectionString;
            NativeConnection.Open();
        }


        /// <summary>
        /// Closes connection.
        /// </summary>
        public virtual void Close()
        {
            NativeConnection.Close();
        }


        /// <summary>
        /// Begins new SQL transaction.
        /// </summary>
        public virtual void BeginTransaction()
        {
            // The connection must already be open. The transaction is attached to commands
            // built by ExecuteQuery.
            mSqlTransaction = (OleDbTransaction)NativeConnection.BeginTransaction();
        }


        /// <summary>
        /// Commits transaction.
        /// </summary>
        public virtual void CommitTransaction()
        {
            // Throws NullReferenceException if no transaction was started; the field is cleared
            // only after Commit succeeds.
            mSqlTransaction.Commit();
            mSqlTransaction = null;
        }


        /// <summary>
        /// Rollbacks transaction.
        /// </summary>
        public virtual void RollbackTransaction()
        {
            // Same rule as CommitTransaction: a transaction must exist, and the field is cleared
            // only after Rollback succeeds.
            mSqlTransaction.Rollback();
            mSqlTransaction = null;
        }


        /// <summary>
        /// Indicates whether transaction is started already.
        /// </summary>
        public virtual bool IsTransaction()
        {
            if (mSqlTransaction == null)
            {
                return false;
            }

            return true;
        }

        #endregion

        #region "Other methods"

        /// <summary>
        /// Returns the OleDb data type used for binary data.
        /// </summary>
        public virtual object GetBlobType()
        {
            // Returned as object so callers work through the provider-neutral interface.
            return OleDbType.Binary;
        }

        #endregion

    }
}
