/*
 * Wraps a single record of a named class as the first row of the first table in a DataSet, and
 * loads and saves it through named queries. Each constructor calls one RunNew overload. The
 * overloads build a blank row from the class's XML schema, import a given row into that schema, or
 * fill the DataSet from the "<className>.select" query. Insert, Update and Delete run
 * "<className>.insert", ".update" and ".delete" through Connection. Insert and Update turn the row
 * into parameters with SpecialFunctions.ConvertDataRowToParams.
 */
using System;
using System.Data;
using Kentico.CMS.MetadataEngine;
using Kentico.LicenseProvider;
using Microsoft.VisualBasic;

namespace Kentico.CMS.DataEngine {
    public class DataClass {
        protected GeneralConnection mConnection;
        protected DataSet mDataSet;
        protected string mClassName;
        /// <summary>
        /// If no connection was passed to a constructor, a default GeneralConnection is created on
        /// first use and then kept.
        /// </summary>
        public virtual GeneralConnection Connection {
            get {
                if (mConnection == null)
                    mConnection = new GeneralConnection();
                return mConnection;
            }
            set { mConnection = value; }
        }
        /// <summary>
        /// Always reads table 0, row 0, so it throws after Delete or after a select that found
        /// nothing; check IsEmpty first.
        /// </summary>
        public virtual DataRow DataRow {
            get { return mDataSet.Tables[0].Rows[0]; }
        }
        public virtual string ClassName {
            get { return mClassName; }
        }
        public virtual void SelectData(object primaryKeyValue) {
            // Each parameter row holds a name, a value and an optional type; the type slot stays
            // null here.
            object[,] addParams = new object[1, 3];
            addParams[0, 0] = "@ID";
            addParams[0, 1] = primaryKeyValue;
            // Replaces the whole DataSet with the query result, e.g. class "x" with key 5 runs
            // "x.select" with @ID = 5.
            mDataSet = Connection.ExecuteQuery((ClassName + ".select"), addParams);
        }
        public virtual void Insert() {
            DataSet resultSet = null;
            resultSet = Connection.ExecuteQuery((ClassName + ".insert"), SpecialFunctions.ConvertDataRowToParams(mDataSet.Tables[0].Rows[0], Connection.DataConnection));
            if ((resultSet.Tables.Count > 0) && (resultSet.Tables[0].Rows.Count > 0)) {
                // A value returned by the insert query is written back into the row under the
                // result's first column name, e.g. result column "ID" = 42 sets row["ID"] to 42.
                mDataSet.Tables[0].Rows[0][resultSet.Tables[0].Columns[0].ColumnName] = resultSet.Tables[0].Rows[0][0];
            }
        }
        public virtual void Update() {
            Connection.ExecuteQuery((ClassName + ".update"), SpecialFunctions.ConvertDataRowToParams(mDataSet.Tables[0].Rows[0], Connection.DataConnection));
        }
        public virtual void Delete() {
            object[,] addParams = new object[1, 3];
            addParams[0, 0] = "@ID";
            // The key is taken from column 0 of the row, so the class's schema must put the
            // primary key first.
            addParams[0, 1] = mDataSet.Tables[0].Rows[0][0];
            Connection.ExecuteQuery((ClassName + ".delete"), addParams);
            // After this, IsEmpty returns true and DataRow throws.
            mDataSet.Tables[0].Clear();
        }
        public DataClass(string className) {
            RunNew(className);
        }
        public DataClass(string className, GeneralConnection conn)
            : base() {
            // The field is set before RunNew so that a select run from RunNew already uses this
            // connection.
            mConnection = conn;
            RunNew(className);
        }
        public DataClass(string className, DataRow dataRow) {
            RunNew(className, dataRow);
        }
        public DataClass(string className, DataRow dataRow, GeneralConnection conn)
            : base() {
            mConnection = conn;
            RunNew(className, dataRow);
        }
        public DataClass(string className, object primaryKeyValue) {
            RunNew(className, primaryKeyValue);
        }
        public DataClass(string className, object primaryKeyValue, GeneralConnection conn)
            : base() {
            mConnection = conn;
            RunNew(className, primaryKeyValue);
        }
        public virtual object GetValue(string columnName) {
            // GetValue turns DBNull into null, and SetValue turns null back into DBNull, so
            // callers only see null.
            if (DataRow[columnName] == DBNull.Value) {
                return null;
            } else {
                return DataRow[columnName];
            }
        }
        public virtual void SetValue(string columnName, object value) {
            if (value == null) {
                value = DBNull.Value;
            }
            DataRow[columnName] = value;
        }
        public virtual Boolean IsEmpty() {
            if ((mDataSet == null) || (mDataSet.Tables.Count == 0) || (mDataSet.Tables[0].Rows.Count == 0)) {
                return true;
            }
            return false;
        }
        protected virtual void RunNew(string className) {
            mClassName = className;
            mDataSet = new DataSet();
            // Read the XML schema definition
            mDataSet.ReadXmlSchema(MetadataProvider.GetXmlSchema(className));
            // Grant NULL values for all columns, initialize columns to DBNull.Value
            DataRow dataRowObject = null;
            // NewRow only creates a detached row; it joins the table at the Rows.Add below.
            dataRowObject = mDataSet.Tables[0].NewRow();
            for (int num = 0; num <= dataRowObject.Table.Columns.Count - 1; num++) {
                // Every column is made nullable and writable so the blank row can be added and any
                // column can be set later.
                dataRowObject.Table.Columns[num].AllowDBNull = true;
                dataRowObject[num] = DBNull.Value;
                dataRowObject.Table.Columns[num].ReadOnly = false;
            }
            mDataSet.Tables[0].Rows.Add(dataRowObject);
        }
        protected virtual void RunNew(string className, DataRow dataRowObject) {
            mClassName = className;
            mDataSet = new DataSet();
            // Read the XML schema definition
            mDataSet.ReadXmlSchema(MetadataProvider.GetXmlSchema(className));
            // Import the given row into the DataSet
            mDataSet.Tables[0].ImportRow(dataRowObject);
        }
        protected virtual void RunNew(string className, object pkValue) {
            mClassName = className;
            // No schema is read here; the DataSet's columns come entirely from the select result.
            SelectData(pkValue);
        }
    }
}
