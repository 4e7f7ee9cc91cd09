/*
 * Turns a DataRow into the parameter array that the query methods take, with one entry per column
 * in column order.
 */
using System;
using System.Data;
using Kentico.CMS.IDataConnectionLibrary;
using Kentico.LicenseProvider;

namespace Kentico.CMS.DataEngine {
    public class SpecialFunctions {
        public static object[,] ConvertDataRowToParams(DataRow sourceDataRow, IDataConnection dataConnection) {
            object[,] retParams = null;
            retParams = new object[sourceDataRow.Table.Columns.Count, 3];
            for (Int32 i = retParams.GetLowerBound(0); i <= retParams.GetUpperBound(0); i++) {
                // Slot 0 is "@" plus the column name, and slot 1 is the raw value, so DBNull stays
                // DBNull.
                retParams[i, 0] = '@' + sourceDataRow.Table.Columns[i].ColumnName;
                retParams[i, 1] = sourceDataRow[i];

                // Byte arrays get the provider's blob type. Strings get NText when MaxLength
                // exceeds 1,000,000 and NVarChar otherwise, e.g. MaxLength 200 gives NVarChar.
                // Every other type leaves slot 2 null.
                switch (sourceDataRow.Table.Columns[i].DataType.FullName.ToLower()) {
                    case "system.byte[]":
                        retParams[i, 2] = dataConnection.GetBlobType();
                        break;
                    case "system.string":
                        if (sourceDataRow.Table.Columns[i].MaxLength > 1000000)
                            retParams[i, 2] = SqlDbType.NText;
                        else
                            retParams[i, 2] = SqlDbType.NVarChar;
                        break;
                }
            }
            return retParams;
        }
    }
}
