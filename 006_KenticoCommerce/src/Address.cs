using System.Data;
using System;

using Kentico.CMS.DataEngine;


namespace Kentico.Commerce
{
	/// <summary>
	/// COM.Address data container class
	/// </summary>
    public class Address : DataClass
    {
        #region "Constants"

        /// <summary>
        /// The name of the data class.
        /// </summary>
        private const string CLASS_NAME = "COM.Address";
        #endregion

        #region "Constructors"

        /// <summary>
        /// Default constructor
        /// </summary>
        public Address() : base(CLASS_NAME)
        {
        }


        /// <summary>
        /// Constructor with connection string setting
        /// </summary>
        /// <param name="conn">General connection</param>
        public Address(GeneralConnection conn) : base(CLASS_NAME, conn)
        {
        }


        /// <summary>
        /// Object row constructor
        /// </summary>
        /// <param name="dataRow">Object data row</param>
        public Address(DataRow dataRow) : base(CLASS_NAME, dataRow)
        {
        }


        /// <summary>
        /// Object row constructor with connection string parameter
        /// </summary>
        /// <param name="dataRow">Object data row</param>
        /// <param name="conn">General connection</param>
        public Address(DataRow dataRow, GeneralConnection conn) : base(CLASS_NAME, dataRow, conn)
        {
        }


        /// <summary>
        /// Object primary key constructor
        /// </summary>
        /// <param name="primaryKeyValue">Object primary key</param>
        public Address(object primaryKeyValue) : base(CLASS_NAME, primaryKeyValue)
        {
        }


        /// <summary>
        /// Object primary key constructor with connection string parameter
        /// </summary>
        /// <param name="primaryKeyValue">Object primary key</param>
        /// <param name="conn">General connection</param>
        public Address(object primaryKeyValue, GeneralConnection conn) : base(CLASS_NAME, primaryKeyValue, conn)
        {
        }


        #endregion


        #region "Custom methods"

        /// <summary>
        /// Retrieves customer's address from last order according to the provided address type
        /// </summary>
        /// <param name="customerID">ID of the customer</param>
        /// <param name="addressType">Type of the address</param>
        /// <param name="conn">Connection</param>
        /// <exception cref="System.ArgumentNullException">conn</exception>
        /// <exception cref="System.ArgumentException">Invalid AddressType value.</exception>
        public static Address GetAddressFromLastOrder(int customerID, AddressTypeEnum addressType, GeneralConnection conn)
        {
            if (conn == null)
            {
                throw new ArgumentNullException("conn");
            }

            // Rejects integer values cast to the enum that are not defined members, so the switch
            // below only sees the known types.
            if (!Enum.IsDefined(typeof(AddressTypeEnum), addressType))
            {
                throw new ArgumentException("Invalid AddressType value.");
            }

            DataSet ds = null;
            Address address = null;
            // Only the first row of the result is treated as the last order.
            ds = conn.ExecuteQuery("com.order.selectlastcustomerorder", new object[,] { { "@ID", customerID, null } });

            if (ds != null && ds.Tables[0].Rows.Count > 0)
            {
                // The order is built without a connection, so the address lookups below use the
                // order's Connection property as the row constructor leaves it.
                Order order = new Order(ds.Tables[0].Rows[0]);

                switch (addressType)
                {
                    case AddressTypeEnum.InvoiceAddress:
                        // Yields null when the order has no address of the requested type.
                        address = order.CustomerAddress;
                        break;

                    case AddressTypeEnum.ShippingAddress:
                        address = order.ShippingAddress;
                        break;
                }
            }

            return address;
        }


        /// <summary>
        /// Checks if the address is identical with the specified address.
        /// </summary>
        /// <param name="address">Address</param>
        /// <returns>Information the address is identical with the specified address.</returns>
        /// <exception cref="System.InvalidOperationException">The current object does not contain any data for performing this operation.</exception>
        public bool IsIdentical(Address address)
        {
            // An unloaded current address cannot be compared. A null argument is not checked and
            // fails on its first GetValue call.
            if (this.IsEmpty())
            {
                throw new InvalidOperationException("The current object does not contain any data for performing this operation.");
            }

            // Fields are compared one at a time and the method returns on the first mismatch. Ids
            // are compared as integers, so null and 0 count as equal.
            if (Convert.ToInt32(address.GetValue("CustomerID")) != Convert.ToInt32(GetValue("CustomerID")))
            {
                return false;
            }
            if (Convert.ToInt32(address.GetValue("AddressCountryID")) != Convert.ToInt32(GetValue("AddressCountryID")))
            {
                return false;
            }
            if (Convert.ToInt32(address.GetValue("AddressStateID")) != Convert.ToInt32(GetValue("AddressStateID")))
            {
                return false;
            }
            // The strings are compared ordinally and are case sensitive. Convert.ToString makes
            // null and DBNull compare equal to empty text.
            if (Convert.ToString(address.GetValue("AddressName")) != Convert.ToString(GetValue("AddressName")))
            {
                return false;
            }
            if (Convert.ToString(address.GetValue("AddressLine1")) != Convert.ToString(GetValue("AddressLine1")))
            {
                return false;
            }
            if (Convert.ToString(address.GetValue("AddressLine2")) != Convert.ToString(GetValue("AddressLine2")))
            {
                return false;
            }
            if (Convert.ToString(address.GetValue("AddressCity")) != Convert.ToString(GetValue("AddressCity")))
            {
                return false;
            }
            if (Convert.ToString(address.GetValue("AddressZip")) != Convert.ToString(GetValue("AddressZip")))
            {
                return false;
            }
            if (Convert.ToString(address.GetValue("DeliveryPhone")) != Convert.ToString(GetValue("DeliveryPhone")))
            {
                return false;
            }

            return true;
        }
        #endregion


        #region "Properties"

        /// <summary>
        /// Customer
        /// </summary>
        public Customer AddressCustomer
        {
            get
            {
                // Loads the owning customer on each access; null when no customer is linked.
                int customerId = Convert.ToInt32(GetValue("CustomerID"));
                Customer customer = null;

                if (customerId > 0)
                {
                    customer = new Customer(customerId, this.Connection);
                }

                return customer;
            }
        }


        /// <summary>
        /// Country
        /// </summary>
        public Country GetCountry
        {
            get
            {
                // A missing or zero country ID gives null.
                int countryId = Convert.ToInt32(GetValue("AddressCountryID"));
                Country country = null;

                if (countryId > 0)
                {
                    country = new Country(countryId, this.Connection);
                }

                return country;
            }
        }


        /// <summary>
        /// State
        /// </summary>
        public State GetState
        {
            get
            {
                // A missing or zero state ID gives null.
                int stateId = Convert.ToInt32(GetValue("AddressStateID"));
                State state = null;

                if (stateId > 0)
                {
                    state = new State(stateId, this.Connection);
                }

                return state;
            }
        }
        #endregion
    }


    /// <summary>
    /// Address type
    /// </summary>
    public enum AddressTypeEnum
    {
        /// <summary>
        /// Invoice address
        /// </summary>
        InvoiceAddress = 0,

        /// <summary>
        /// Shipping address
        /// </summary>
        ShippingAddress = 1
    }
}
