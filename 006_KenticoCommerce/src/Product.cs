using System.Data;
using System;

using Kentico.CMS.DataEngine;


namespace Kentico.Commerce
{
	/// <summary>
	/// COM.Product data container class
	/// </summary>
    public class Product : DataClass
    {
        #region "Constants"

        /// <summary>
        /// The name of the data class.
        /// </summary>
        private const string CLASS_NAME = "COM.Product";
        #endregion

        #region "Constructors"

        /// <summary>
        /// Default constructor
        /// </summary>
        public Product() : base(CLASS_NAME)
        {
        }


        /// <summary>
        /// Constructor with connection string setting
        /// </summary>
        /// <param name="conn">General connection</param>
        public Product(GeneralConnection conn) : base(CLASS_NAME, conn)
        {
        }


        /// <summary>
        /// Object row constructor
        /// </summary>
        /// <param name="dataRow">Object data row</param>
        public Product(DataRow dataRow) : base(CLASS_NAME, dataRow)
        {
        }


        /// <summary>
        /// Object row constructor with connection string parameter
        /// </summary>
        /// <param name="dataRow">Object data row</param>
        /// <param name="conn">General connection</param>
        public Product(DataRow dataRow, GeneralConnection conn) : base(CLASS_NAME, dataRow, conn)
        {
        }


        /// <summary>
        /// Object primary key constructor
        /// </summary>
        /// <param name="primaryKeyValue">Object primary key</param>
        public Product(object primaryKeyValue) : base(CLASS_NAME, primaryKeyValue)
        {
        }


        /// <summary>
        /// Object primary key constructor with connection string parameter
        /// </summary>
        /// <param name="primaryKeyValue">Object primary key</param>
        /// <param name="conn">General connection</param>
        public Product(object primaryKeyValue, GeneralConnection conn) : base(CLASS_NAME, primaryKeyValue, conn)
        {
        }
        #endregion
    }
}
