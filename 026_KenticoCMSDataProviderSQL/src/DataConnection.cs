using System;
using System.Data;
using System.Data.SqlClient;



using Kentico.CMS.IDataConnectionLibrary;
using Kentico.CMS.MetadataEngine;


namespace Kentico.CMS.DataProviderSQL
{
    public class DataConnection : IDataConnection
    {

        #region "Variables"

        protected SqlConnection mNativeConnection;
        protected string mConnectionString;
        /// <summary>
        /// Non-null only between BeginTransaction and Commit or Rollback. ExecuteQuery attaches it
        /// to every command.
        /// </summary>
        public SqlTransaction mSqlTransaction = null;

        #endregion

        #region "Public properties"

        /// <summary>
        /// SQLConnection of the database.
        /// </summary>
        public virtual IDbConnection NativeConnection
        {
            get
            {
                // The connection is created lazily without a connection string. Open assigns the
                // string just before opening.
                if (mNativeConnection == null)
                {
                    mNativeConnection = new SqlConnection();
                }
                return mNativeConnection;
            }
            set
            {
                // The cast throws InvalidCastException for any IDbConnection that is not a
                // SqlConnection.
                mNativeConnection = (SqlConnection)value;
            }
        }


        /// <summary>
        /// SQLConnection of the database.
        /// </summary>
        IDbConnection IDataConnection.NativeConnection
        {
            get
            {
                return NativeConnection;
            }
            set
            {
                NativeConnection = value;
            }
        }


        /// <summary>
        /// Connection string which is used to connect to the database.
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


        /// <summary>
        /// Connection string which is used to connect to the database.
        /// </summary>
        string IDataConnection.ConnectionString
        {
            get
            {
                return ConnectionString;
            }

            set
            {
                ConnectionString = value;
            }
        }

        #endregion

        #region "Public methods"


        #region "Methods"

        /// <summary>
        /// Returns the data (stored in ADO.NET DataSet object), which is the result of executing the query on the database.
        /// Throws exception in the case that some error occurs.
        /// </summary>
        /// <param name="queryText">Query (Stored procedure) name</param>
        /// <param name="queryParams">Array of the query parameters</param>
        /// <param name="queryType">Type of the query</param>
        public virtual DataSet ExecuteQuery(string queryText, object[,] queryParams, MetadataQueryTypeEnum queryType)
        {
            SqlCommand cmd = new SqlCommand();
            int i = 0;

            // Append parameteres to the query
            SqlDataAdapter da = new SqlDataAdapter();

            DataSet ds = new DataSet();

            SqlParameter prm = null;

            cmd.CommandText = queryText;

            // Any other query type leaves CommandType at its default, Text.
            switch (queryType)
            {
                case MetadataQueryTypeEnum.SQLQuery:
                    cmd.CommandType = CommandType.Text;
                    break;

                case MetadataQueryTypeEnum.StoredProcedure:
                    cmd.CommandType = CommandType.StoredProcedure;
                    break;
            }

            // Commands run inside the pending transaction when one exists; with a null transaction
            // they run on the bare connection. SqlClient rejects a command whose connection has a
            // pending transaction the command does not carry, so this line has to stay.
            cmd.Transaction = mSqlTransaction;

            if (queryParams != null)
            {
                i = queryParams.GetLowerBound(0);

                for (; (i <= queryParams.GetUpperBound(0)); i++)
                {
                    // Each row holds name, value and an optional SqlDbType at column 2. The array
                    // therefore needs at least three columns, even when no type is given. When the
                    // type is null, SqlClient infers the type from the value.
                    if (queryParams.GetValue(i, 2) != null)
                    {
                        prm = new SqlParameter();
                        prm.ParameterName = Convert.ToString(queryParams[i, 0]);
                        prm.Value = queryParams[i, 1];
                        prm.SqlDbType = (SqlDbType)queryParams.GetValue(i, 2);
                        cmd.Parameters.Add(prm);
                    }
                    else
                    {
                        cmd.Parameters.Add(Convert.ToString(queryParams.GetValue(i, 0)), queryParams[i, 1]);
                    }
                }
            }

            cmd.Connection = (SqlConnection)NativeConnection;
            da.SelectCommand = cmd;
            try
            {
                // A connection that was already open (for example one holding a transaction) is
                // left open for its owner. Only a connection opened here is closed again
                // afterwards.
                if (!IsOpen())
                {
                    this.Open();
                    try
                    {
                        da.Fill(ds);
                    }
                    finally
                    {
                        // A connection opened by this call is closed again even when Fill throws.
                        this.Close();
                    }
                }
                else
                {
                    da.Fill(ds);
                }
            }
            catch (SqlException ex)
            {
                // Only the message of the SqlException is kept; the original exception is not
                // passed on as the inner exception. Other exception types propagate unchanged.
                Exception e = new Exception("Kentico.CMS.DataProviderSQL.ExecuteQuery: Query: " + queryText + ": caused exception: " + ex.Message);
                throw e;
            }

            return ds;
        }


        /// <summary>
        /// Returns the data (stored in ADO.NET DataSet object), which is the result of executing the query on the database.
        /// Throws exception in the case that some error occurs.
        /// </summary>
        /// <param name="queryText">Query (Stored procedure) name</param>
        /// <param name="queryParams">Array of the query parameters</param>
        /// <param name="queryType">Type of the query</param>
        DataSet IDataConnection.ExecuteQuery(string queryText, object[,] queryParams, MetadataQueryTypeEnum queryType)
        {
            return ExecuteQuery(queryText, queryParams, queryType);
        }


        /// <summary>
        /// Returns true if the data convection is currently open.
        /// </summary>
        public virtual bool IsOpen()
        {
            return (this.NativeConnection.State == System.Data.ConnectionState.Open);
        }

        /// <summary>
        /// Returns true if the data convection is currently open.
        /// </summary>
        bool IDataConnection.IsOpen()
        {
            return IsOpen();
        }

        /// <summary>
        /// Opens the data connection.
        /// </summary>
        public virtual void Open()
        {
            // Calling Open on an already open connection does nothing, so callers may call it
            // repeatedly.
            if (!this.IsOpen())
            {
                // The connection string can be assigned only while the connection is closed, which
                // is why this happens inside the IsOpen check.
                NativeConnection.ConnectionString = ConnectionString;
                NativeConnection.Open();
            }

        }

        /// <summary>
        /// Opens the data connection.
        /// </summary>
        void IDataConnection.Open()
        {
            Open();
        }


        /// <summary>
        /// Closes the data connection.
        /// </summary>
        public virtual void Close()
        {
            if (this.IsOpen())
            {
                NativeConnection.Close();
            }
        }

        /// <summary>
        /// Closes the data connection.
        /// </summary>
        void IDataConnection.Close()
        {
            Close();
        }

        /// <summary>
        /// Begins the transaction.
        /// </summary>
        public virtual void BeginTransaction()
        {
            // Only one transaction is held at a time, and a second Begin call is ignored. The
            // connection must already be open, or BeginTransaction throws.
            if (!IsTransaction())
            {
                mSqlTransaction = (SqlTransaction)NativeConnection.BeginTransaction();
            }
        }

        /// <summary>
        /// Begins the transaction.
        /// </summary>
        void IDataConnection.BeginTransaction()
        {
            BeginTransaction();
        }

        /// <summary>
        /// Commits the pending transaction.
        /// </summary>
        public virtual void CommitTransaction()
        {
            if (mSqlTransaction != null)
            {
                mSqlTransaction.Commit();
                // The reference is cleared so IsTransaction reports false. Later queries then run
                // without a transaction.
                mSqlTransaction = null;
            }
        }

        /// <summary>
        /// Commits the pending transaction.
        /// </summary>
        void IDataConnection.CommitTransaction()
        {
            CommitTransaction();
        }

        /// <summary>
        /// Rollback the transaction.
        /// </summary>
        public virtual void RollbackTransaction()
        {
            if (mSqlTransaction != null)
            {
                mSqlTransaction.Rollback();
                // Like commit, clearing the reference ends the pending state. Rollback or commit
                // with no transaction does nothing.
                mSqlTransaction = null;
            }
        }

        /// <summary>
        /// Rollback the transaction.
        /// </summary>
        void IDataConnection.RollbackTransaction()
        {
            RollbackTransaction();
        }

        /// <summary>
        /// Returns true if the transaction is pending.
        /// </summary>
        public virtual bool IsTransaction()
        {
            if (mSqlTransaction == null)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Returns true if the transaction is pending.
        /// </summary>
        bool IDataConnection.IsTransaction()
        {
            return IsTransaction();
        }

        /// <summary>
        /// Returns the database specific type of the blob column.
        /// </summary>
        public virtual object GetBlobType()
        {
            // Returned as a boxed SqlDbType value. Callers cast it back and can use it as column 2
            // of a query parameter row.
            return System.Data.SqlDbType.Binary;
        }

        /// <summary>
        /// Returns the database specific type of the blob column.
        /// </summary>
        object IDataConnection.GetBlobType()
        {
            return GetBlobType();
        }

        #endregion

        #endregion

    }
}
