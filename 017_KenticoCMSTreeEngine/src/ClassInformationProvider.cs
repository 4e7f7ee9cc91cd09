using System;
using System.Data;
using System.Threading;
using Microsoft.VisualBasic;

namespace Kentico.CMS.TreeEngine
{
	/// <summary>
	/// Summary description for ClassInformationProvider.
	/// </summary>
	public class ClassInformationProvider
	{
		/// <summary>
		/// Class tables,
		/// It contains metadata for classes
		/// </summary>
		protected static DataSet mclassTables = null;

		static ClassInformationProvider()
		{ 
		}

		/// <summary>
		/// Returns data row for specific class indentified by class name
		/// </summary>
		/// <param name="className">Class name</param>
		/// <param name="treeProvider">TreeProvider</param>
		/// <returns>DataRow from class table representing class</returns>
		public static DataRow GetClassRow(string className, TreeProvider treeProvider)
		{
			DataRow[] rows = null;
			DataRow result = null;
			DataTable classTable = null;

			if (mclassTables == null)
			{
				mclassTables = new DataSet();
			}

			EnsureTables(treeProvider);

			classTable = mclassTables.Tables[0];
			// Single quotes are doubled so the class name stays inside the DataTable.Select string
			// literal.
			rows = classTable.Select("ClassName = '" + Strings.Replace(className, "'", "''", 1, -1, CompareMethod.Binary) + "'");
			if (rows.GetUpperBound(0) > -1)
			{
				result = rows[0];
			}
			return result;
		}


        /// <summary>
        /// Returns data row for specific class indentified by class ID
        /// </summary>
        /// <param name="classID">Class ID</param>
        public static DataRow GetClassRow(int classID, TreeProvider treeProvider)
        {
            DataRow[] rows = null;
            DataRow result = null;
            DataTable classTable = null;

            if (mclassTables == null)
            {
                mclassTables = new DataSet();
            }

            EnsureTables(treeProvider);

            classTable = mclassTables.Tables[0];
            rows = classTable.Select("ClassID = '" + Strings.Replace(classID.ToString(), "'", "''", 1, -1, CompareMethod.Binary) + "'");
            if (rows.GetUpperBound(0) > -1)
            {
                result = rows[0];
            }
            return result;
        }


		/// <summary>
		/// Clears cached metadata records
		/// </summary>
		public static void ClearMetadata()
		{
			mclassTables = null;
		}

		/// <summary>
		/// Ensures that class tables contain data
		/// </summary>
		/// <param name="treeProvider"></param>
		protected static void EnsureTables(TreeProvider treeProvider)
		{
			// The count is checked again after the lock is taken so only one thread loads the
			// class table.
			DataSet tables = mclassTables;
			if (tables.Tables.Count == 0)
			{
				Monitor.Enter(tables);
				try
				{
					if (tables.Tables.Count == 0)
					{
						// Get all classes
						DataTable classTable = treeProvider.Connection.ExecuteQuery("CMS.Class.SelectAll", null).Tables[0].Copy();				
						tables.Tables.Add(classTable);
					}
				}
				finally
				{
					// The lock is released even if the query throws.
					Monitor.Exit(tables);
				}
			}
		}
	}
}
