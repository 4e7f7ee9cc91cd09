using System.Data;
using System;

using Kentico.CMS.DataEngine;


namespace Kentico.Commerce
{
	/// <summary>
	/// COM.Customer data container class
	/// </summary>
    public class Customer : DataClass
    {
        #region "Constants"

        /// <summary>
        /// The name of the data class.
        /// </summary>
        private const string CLASS_NAME = "COM.Customer";
        #endregion

        #region "Constructors"

        /// <summary>
        /// Default constructor
        /// </summary>
        public Customer() : base(CLASS_NAME)
        {
        }


        /// <summary>
        /// Constructor with connection string setting
        /// </summary>
        /// <param name="conn">General connection</param>
        public Customer(GeneralConnection conn) : base(CLASS_NAME, conn)
        {
        }


        /// <summary>
        /// Object row constructor
        /// </summary>
        /// <param name="dataRow">Object data row</param>
        public Customer(DataRow dataRow) : base(CLASS_NAME, dataRow)
        {
        }


        /// <summary>
        /// Object row constructor with connection string parameter
        /// </summary>
        /// <param name="dataRow">Object data row</param>
        /// <param name="conn">General connection</param>
        public Customer(DataRow dataRow, GeneralConnection conn) : base(CLASS_NAME, dataRow, conn)
        {
        }


        /// <summary>
        /// Object primary key constructor
        /// </summary>
        /// <param name="primaryKeyValue">Object primary key</param>
        public Customer(object primaryKeyValue) : base(CLASS_NAME, primaryKeyValue)
        {
        }


        /// <summary>
        /// Object primary key constructor with connection string parameter
        /// </summary>
        /// <param name="primaryKeyValue">Object primary key</param>
        /// <param name="conn">General connection</param>
        public Customer(object primaryKeyValue, GeneralConnection conn) : base(CLASS_NAME, primaryKeyValue, conn)
        {
        }
        #endregion


        #region "Custom methods"

        /// <summary>
        /// Returns customer in Kentico CMS related to the specified Kentico CMS user
        /// </summary>
        /// <param name="userID">Kentico CMS user ID</param>
        /// <param name="conn">Connection string</param>
        public static Customer GetCustomerByUser(int userID, GeneralConnection conn)
        {
            // The connection is required because the lookup runs a stored query on it.
            if (conn == null) 
            {
                throw new ArgumentNullException("conn");
            }

            DataSet ds = null;
            Customer customer = null;
            ds = conn.ExecuteQuery("com.customer.selectbyuser", new object[,] { { "@ID", userID, null } });

            // Only the first matching row is used. It is read as though the query returned at
            // least one table.
            if (ds != null && ds.Tables[0].Rows.Count > 0)
            {
                // The returned customer is built from the row without being given the connection.
                customer = new Customer(ds.Tables[0].Rows[0]);
            }

            return customer;
        }


        /// <summary>
        /// Returns orders of the customer
        /// </summary>
        public DataSet GetOrders()
        {
            // Only a saved customer, one with an ID above zero, is queried; otherwise null is
            // returned.
            int customerId = Convert.ToInt32(GetValue("CustomerID"));
            DataSet ds = null;

            if (customerId > 0)
            {
                ds = Connection.ExecuteQuery("com.order.selectbycustomer", new object[,] { { "@ID", customerId, null } });
            }

            // A result with no tables becomes null. An empty table is returned as it is.
            if ((ds != null) && (ds.Tables.Count > 0))
            {
                return ds;
            }
            
            return null;
        }
        #endregion
    }
}
