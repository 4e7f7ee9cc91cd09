using System.Data;
using System;

using Kentico.CMS.DataEngine;

namespace Kentico.Commerce
{
    /// <summary>
    /// COM.State data container class
    /// </summary>
    public class State : DataClass
    {
        #region "Constants"

        /// <summary>
        /// The name of the data class.
        /// </summary>
        private const string CLASS_NAME = "COM.State";
        #endregion

        #region "Constructors"

        /// <summary>
        /// Default constructor
        /// </summary>
        public State()
            : base(CLASS_NAME)
        {
        }

        /// <summary>
        /// Constructor with connection string setting
        /// </summary>
        /// <param name="conn">General connection</param>
        public State(GeneralConnection conn)
            : base(CLASS_NAME, conn)
        {
        }

        /// <summary>
        /// Object row constructor
        /// </summary>
        /// <param name="dataRow">Object data row</param>
        public State(DataRow dataRow)
            : base(CLASS_NAME, dataRow)
        {
        }

        /// <summary>
        /// Object row constructor with connection string parameter
        /// </summary>
        /// <param name="dataRow">Object data row</param>
        /// <param name="conn">General connection</param>
        public State(DataRow dataRow, GeneralConnection conn)
            : base(CLASS_NAME, dataRow, conn)
        {
        }

        /// <summary>
        /// Object primary key constructor
        /// </summary>
        /// <param name="primaryKeyValue">Object primary key</param>
        public State(object primaryKeyValue)
            : base(CLASS_NAME, primaryKeyValue)
        {
        }

        /// <summary>
        /// Object primary key constructor with connection string parameter
        /// </summary>
        /// <param name="primaryKeyValue">Object primary key</param>
        /// <param name="conn">General connection</param>
        public State(object primaryKeyValue, GeneralConnection conn)
            : base(CLASS_NAME, primaryKeyValue, conn)
        {
        }
        #endregion


        #region "Properties"

        /// <summary>
        /// Country
        /// </summary>
        public Country Country
        {
            get
            {
                // The state's own CountryID is used. Each access queries the database again.
                int countryId = Convert.ToInt32(GetValue("CountryID"));
                Country country = null;

                // Null is returned when no country is set, rather than loading a record with ID 0.
                if (countryId > 0)
                {
                    country = new Country(countryId, this.Connection);
                }

                return country;
            }
        }
        #endregion
    }
}
