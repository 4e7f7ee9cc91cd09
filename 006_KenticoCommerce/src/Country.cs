using System.Data;
using System;

using Kentico.CMS.DataEngine;

namespace Kentico.Commerce
{
    /// <summary>
    /// COM.Country data container class
    /// </summary>
    public class Country : DataClass
    {
        #region "Constants"

        /// <summary>
        /// The name of the data class.
        /// </summary>
        private const string CLASS_NAME = "COM.Country";
        #endregion

        #region "Constructors"

        /// <summary>
        /// Default constructor
        /// </summary>
        public Country()
            : base(CLASS_NAME)
        {
        }

        /// <summary>
        /// Constructor with connection string setting
        /// </summary>
        /// <param name="conn">General connection</param>
        public Country(GeneralConnection conn)
            : base(CLASS_NAME, conn)
        {
        }

        /// <summary>
        /// Object row constructor
        /// </summary>
        /// <param name="dataRow">Object data row</param>
        public Country(DataRow dataRow)
            : base(CLASS_NAME, dataRow)
        {
        }

        /// <summary>
        /// Object row constructor with connection string parameter
        /// </summary>
        /// <param name="dataRow">Object data row</param>
        /// <param name="conn">General connection</param>
        public Country(DataRow dataRow, GeneralConnection conn)
            : base(CLASS_NAME, dataRow, conn)
        {
        }

        /// <summary>
        /// Object primary key constructor
        /// </summary>
        /// <param name="primaryKeyValue">Object primary key</param>
        public Country(object primaryKeyValue)
            : base(CLASS_NAME, primaryKeyValue)
        {
        }

        /// <summary>
        /// Object primary key constructor with connection string parameter
        /// </summary>
        /// <param name="primaryKeyValue">Object primary key</param>
        /// <param name="conn">General connection</param>
        public Country(object primaryKeyValue, GeneralConnection conn)
            : base(CLASS_NAME, primaryKeyValue, conn)
        {
        }
        #endregion


        #region "Public methods"

        /// <summary>
        /// Returns whether the country is an EU member
        /// </summary>
        public bool AddVATValues()
        {
            // Despite the method name, this returns the CountryIsEuMember flag. It reads the row
            // directly, so it fails when the object has no loaded row or the value is DBNull.
            return Convert.ToBoolean(this.DataRow["CountryIsEuMember"]);
        }
        #endregion


        #region "Properties"

        /// <summary>
        /// State list
        /// </summary>
        public DataSet GetStates
        {
            get
            {
                // Runs the query on every access, because this is a property.
                int countryId = Convert.ToInt32(GetValue("CountryID"));
                DataSet ds = null;

                if (countryId > 0)
                {
                    ds = Connection.ExecuteQuery("com.state.selectbycountry", new object[,] { { "@ID", countryId, null } });
                }

                // Null means either an unsaved country or a result with no tables.
                if ((ds != null) && (ds.Tables.Count > 0))
                {
                    return ds;
                }
                
                return null;
            }
        }
        #endregion
    }
}
