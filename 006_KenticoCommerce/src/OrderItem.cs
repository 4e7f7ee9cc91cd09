using System.Data;
using System;

using Kentico.CMS.DataEngine;


namespace Kentico.Commerce
{
	/// <summary>
	/// COM.OrderItem data container class
	/// </summary>
    public class OrderItem : DataClass
    {
        #region "Constants"

        /// <summary>
        /// The name of the data class.
        /// </summary>
        private const string CLASS_NAME = "COM.OrderItem";
        #endregion

        #region "Constructors"

        /// <summary>
        /// Default constructor
        /// </summary>
        public OrderItem() : base(CLASS_NAME)
        {
        }


        /// <summary>
        /// Constructor with connection string setting
        /// </summary>
        /// <param name="conn">General connection</param>
        public OrderItem(GeneralConnection conn) : base(CLASS_NAME, conn)
        {
        }


        /// <summary>
        /// Object row constructor
        /// </summary>
        /// <param name="dataRow">Object data row</param>
        public OrderItem(DataRow dataRow) : base(CLASS_NAME, dataRow)
        {
        }


        /// <summary>
        /// Object row constructor with connection string parameter
        /// </summary>
        /// <param name="dataRow">Object data row</param>
        /// <param name="conn">General connection</param>
        public OrderItem(DataRow dataRow, GeneralConnection conn) : base(CLASS_NAME, dataRow, conn)
        {
        }


        /// <summary>
        /// Object primary key constructor
        /// </summary>
        /// <param name="primaryKeyValue">Object primary key</param>
        public OrderItem(object primaryKeyValue) : base(CLASS_NAME, primaryKeyValue)
        {
        }


        /// <summary>
        /// Object primary key constructor with connection string parameter
        /// </summary>
        /// <param name="primaryKeyValue">Object primary key</param>
        /// <param name="conn">General connection</param>
        public OrderItem(object primaryKeyValue, GeneralConnection conn) : base(CLASS_NAME, primaryKeyValue, conn)
        {
        }


        #endregion


        #region "Properties"

        /// <summary>
        /// Order
        /// </summary>
        public Order Order
        {
            get
            {
                // A new Order is loaded on each access through this item's connection, so after
                // AddOrderItem it uses the order's connection.
                int orderId = Convert.ToInt32(GetValue("OrderID"));
                Order order = null;

                // An item that is not yet linked to an order, with OrderID 0 or missing, gives
                // null.
                if (orderId > 0)
                {
                    order = new Order(orderId, this.Connection);
                }

                return order;
            }
        }
        #endregion
    }
}
