using System.Data;
using System;
using System.Collections;
using System.Collections.Generic;

using Kentico.CMS.DataEngine;


namespace Kentico.Commerce
{
	/// <summary>
	/// COM.Order data container class
	/// </summary>
    public class Order : DataClass
    {
        #region "Constants"

        /// <summary>
        /// The name of the data class.
        /// </summary>
        private const string CLASS_NAME = "COM.Order";
        #endregion

        #region "Constructors"

        /// <summary>
        /// Default constructor
        /// </summary>
        public Order() : base(CLASS_NAME)
        {
        }


        /// <summary>
        /// Constructor with connection string setting
        /// </summary>
        /// <param name="conn">General connection</param>
        public Order(GeneralConnection conn) : base(CLASS_NAME, conn)
        {
        }


        /// <summary>
        /// Object row constructor
        /// </summary>
        /// <param name="dataRow">Object data row</param>
        public Order(DataRow dataRow) : base(CLASS_NAME, dataRow)
        {
        }


        /// <summary>
        /// Object row constructor with connection string parameter
        /// </summary>
        /// <param name="dataRow">Object data row</param>
        /// <param name="conn">General connection</param>
        public Order(DataRow dataRow, GeneralConnection conn) : base(CLASS_NAME, dataRow, conn)
        {
        }


        /// <summary>
        /// Object primary key constructor
        /// </summary>
        /// <param name="primaryKeyValue">Object primary key</param>
        public Order(object primaryKeyValue) : base(CLASS_NAME, primaryKeyValue)
        {
        }


        /// <summary>
        /// Object primary key constructor with connection string parameter
        /// </summary>
        /// <param name="primaryKeyValue">Object primary key</param>
        /// <param name="conn">General connection</param>
        public Order(object primaryKeyValue, GeneralConnection conn) : base(CLASS_NAME, primaryKeyValue, conn)
        {
        }


        #endregion


        #region "Public methods"

        /// <summary>
        /// Adds the specified order item to the order. Current order and the item must use the same connection
        /// </summary>
        /// <param name="item">Item to add</param>
        /// <exception cref="System.InvalidOperationException">The current object does not contain any data for performing this operation.</exception>
        public void AddOrderItem(OrderItem item)
        {
            // An order that has no OrderID yet has not been stored, so items cannot be linked to
            // it; a missing or zero OrderID both end in the exception below.
            int orderId = Convert.ToInt32(GetValue("OrderID"));

            if (orderId == 0)
            {
                throw new InvalidOperationException("The current object does not contain any data for performing this operation.");
            }

            // The item is switched to the order's connection so that its insert runs inside the
            // same transaction as the order update and is rolled back with it.
            item.Connection = Connection;

            Connection.DataConnection.Open();
            Connection.DataConnection.BeginTransaction();

            try
            {
                // Count price per item
                double priceItem = Convert.ToDouble(item.GetValue("UnitPrice")) * Convert.ToDouble(item.GetValue("Units"));
                // VAT is a percentage of the line price, e.g. 2 units at 10.00 with VatRate 20
                // give 20.00 / 100 * 20 = 4.00.
                double vatItem = priceItem / 100 * Convert.ToDouble(item.GetValue("VatRate"));

                // Count new total price
                double totalPrice = CountTotalPrice() + priceItem;
                // Both totals are read from the stored items before the new item is inserted, so
                // the new line is added by hand here; moving the insert above these lines would
                // count it twice.
                double totalVat = CountTotalVat() + vatItem;

                // Shipping is taken as already stored on the order and is not recalculated here.
                double totalShipping = Convert.ToDouble(GetValue("TotalShipping"));
                double totalAmount = totalPrice + totalVat + totalShipping;

                // Add order item
                item.SetValue("OrderID", GetValue("OrderID"));
                item.Insert();

                // Update field with totals
                SetValue("TotalPrice", totalPrice);
                SetValue("TotalVat", totalVat);
                // The difference is stored alongside the rounded amount so that TotalAmount minus
                // RoundDifference gives back the unrounded sum.
                SetValue("RoundDifference", GetRoundDifference(totalAmount));
                SetValue("TotalAmount", GetRoundedPrice(totalAmount));

                // Update order
                Update();

                // Commit happens only after both the item insert and the order update succeed.
                Connection.DataConnection.CommitTransaction();
            }
            catch
            {
                // Any failure undoes the item insert and the order update together, and the
                // original exception is rethrown to the caller.
                Connection.DataConnection.RollbackTransaction();
                throw;
            }
            finally
            {
                // The connection is closed on every path, including after a rollback.
                Connection.DataConnection.Close();
            }
        }


        /// <summary>
        /// Counts total price of order items
        /// </summary>
        /// <returns>Total price</returns>
        public double CountTotalPrice()
        {
            // Reads the items from the database each time it is called.
            return CountTotalPrice(OrderItems);
        }


        /// <summary>
        /// Counts total price of order items
        /// </summary>
        /// <param name="orderItems">Order items</param>
        /// <returns>Returns computed total price</returns>
        public static double CountTotalPrice(DataSet orderItems)
        {
            double totalPrice = 0;

            // A null set, which OrderItems returns for an unsaved order or an empty result, gives
            // a total of 0.
            if (orderItems != null)
            {
                // Only the first table is read, and each row must hold convertible UnitPrice and
                // Units values; a DBNull there makes Convert throw.
                foreach (DataRow item in orderItems.Tables[0].Rows)
                {
                    double unitPrice = Convert.ToDouble(item["UnitPrice"]);
                    double units = Convert.ToDouble(item["Units"]);

                    totalPrice += unitPrice * units;
                }
            }

            return totalPrice;
        }


        /// <summary>
        /// Counts total Vat of order items
        /// </summary>
        /// <returns>Total Vat</returns>
        public double CountTotalVat()
        {
            return CountTotalVat(OrderItems);
        }


        /// <summary>
        /// Counts total Vat.
        /// </summary>
        /// <param name="orderItems">Order items</param>
        /// <returns>Total Vat</returns>
        public static double CountTotalVat(DataSet orderItems)
        {
            // Same loop as CountTotalPrice, with each line price weighted by its own VatRate
            // percentage.
            double TotalVat = 0;

            if (orderItems != null)
            {
                foreach (DataRow item in orderItems.Tables[0].Rows)
                {
                    double unitPrice = Convert.ToDouble(item["UnitPrice"]);
                    double units = Convert.ToDouble(item["Units"]);
                    double vatRate = Convert.ToDouble(item["VatRate"]);
                    
                    // Summed per line with no rounding, so the total may differ from adding
                    // rounded per line VAT values.
                    TotalVat += unitPrice * units / 100 * vatRate;
                }
            }

            return TotalVat;
        }


        /// <summary>
        /// Returns rounding difference for a given price
        /// </summary>
        /// <param name="price">Price</param>
        /// <returns>Rounding difference</returns>
        public static double GetRoundDifference(double price)
        {
            // Falls back to 1 decimal place when the setting cannot be read, because the empty
            // catch swallows the failure.
            int round = 1;

            try
            {
                round = Kentico.Configuration.ConfigManager.GetIntegerValue("COMRoundAmount");
            }
            catch
            {
            }

            // Math.Round uses banker's rounding by default, e.g. 12.345 to 2 places gives 12.34,
            // so the difference here is -0.005. The result is negative when rounding goes down.
            return Math.Round(price, round) - price;
        }


        /// <summary>
        /// Returns price rounded for a given price
        /// </summary>
        /// <param name="price">Price</param>
        /// <returns>Rounded price</returns>
        public static double GetRoundedPrice(double price)
        {
            // Adding the difference back yields Math.Round(price, round) computed through the same
            // setting.
            return price + GetRoundDifference(price);
        }


        /// <summary>
        /// Gives aggregate view of orders` vat
        /// </summary>
        public DataSet GetVatSummary()
        {
            return GetVatSummary(OrderItems);
        }


        /// <summary>
        /// Gives aggregate view of orders` vat
        /// </summary>
        public static DataSet GetVatSummary(DataSet orderItems)
        {
            // Stays null when no items are given, so callers must check for null rather than for
            // an empty table.
            DataSet dataSetVatSummary = null;

            if (orderItems != null)
            {
                // Creates sorted list of vat rates
                SortedList vatRateList = new SortedList();

                foreach (DataRow item in orderItems.Tables[0].Rows)
                {
                    double unitPrice = Convert.ToDouble(item["UnitPrice"]);
                    double units = Convert.ToDouble(item["Units"]);
                    double vatRate = Convert.ToDouble(item["VatRate"]);
                    double vatPrice = unitPrice * units / 100 * vatRate;

                    // Lines that share a rate are summed into one entry. The keys are doubles, so
                    // only rates that are exactly equal are merged.
                    if (vatRateList.Contains(vatRate))
                    {
                        vatRateList[vatRate] = Convert.ToDouble(vatRateList[vatRate]) + vatPrice;
                    }
                    else
                    {
                        vatRateList[vatRate] = vatPrice;
                    }
                }

                dataSetVatSummary = new DataSet();
                dataSetVatSummary.Tables.Add("VatSummary");
                
                dataSetVatSummary.Tables[0].Columns.Add("VatRate", typeof(Double));
                dataSetVatSummary.Tables[0].Columns.Add("VatPrice", typeof(Double));

                foreach (DictionaryEntry vat in vatRateList)
                {
                    // One row per distinct rate, holding the rate and the VAT summed for that
                    // rate.
                    dataSetVatSummary.Tables[0].Rows.Add(new object[] { vat.Key, vat.Value });
                }
            }

            return dataSetVatSummary;
        }

        #endregion


        #region "Properties"

        /// <summary>
        /// Customer
        /// </summary>
        public Customer Customer
        {
            get
            {
                int customerId = Convert.ToInt32(GetValue("CustomerID"));
                Customer customer = null;

                // A missing or zero CustomerID gives null; any other value loads a new Customer on
                // each access.
                if (customerId > 0)
                {
                    customer = new Customer(customerId, this.Connection);
                }

                return customer;
            }
        }


        /// <summary>
        /// Order customer address
        /// </summary>
        public Address CustomerAddress
        {
            get
            {
                // This is the invoice address of the order; Address.GetAddressFromLastOrder maps
                // InvoiceAddress to it.
                int addressId = Convert.ToInt32(GetValue("OrderCustomerAddressID"));
                Address address = null;

                if (addressId > 0)
                {
                    address = new Address(addressId, this.Connection);
                }

                return address;
            }
        }


        /// <summary>
        /// Order items
        /// </summary>
        public DataSet OrderItems
        {
            get
            {
                int orderId = Convert.ToInt32(GetValue("OrderID"));
                DataSet ds = null;

                // An unsaved order, one without an ID, gets null without querying the database.
                if (orderId > 0)
                {
                    ds = Connection.ExecuteQuery("com.orderitem.selectbyorder", new object[,] { { "@ID", orderId, null } });
                }

                // Null is returned rather than a DataSet that holds no tables, so callers test for
                // null only. A table with no rows is still returned.
                if ((ds != null) && (ds.Tables.Count > 0))
                {
                    return ds;
                }
                
                return null;
            }
        }


        /// <summary>
        /// Order status
        /// </summary>
        public string OrderStatus
        {
            get
            {
                int statusId = Convert.ToInt32(GetValue("OrderStatusID"));
                string statusCode = null;

                // Yields the status code name rather than the ID, and null when no status is set.
                if (statusId > 0)
                {
                    DataClass status = new DataClass("COM.OrderStatus", statusId, this.Connection);
                    statusCode = Convert.ToString(status.GetValue("StatusOrderCodeName"));
                }

                return statusCode;
            }
        }


        /// <summary>
        /// Order shipping address
        /// </summary>
        public Address ShippingAddress
        {
            get
            {
                int addressId = Convert.ToInt32(GetValue("OrderShippingAddressID"));
                Address address = null;

                if (addressId > 0)
                {
                    address = new Address(addressId, this.Connection);
                }

                return address;
            }
        }
        #endregion
    }
}
