using System;
using System.Data;
using System.Text;

using Kentico.CMS.DataEngine;
using Microsoft.VisualBasic;

namespace Kentico.CMS.Forums
{
    /// <summary>
    /// Provides special methods for forum support.
    /// </summary>

    public class ForumFunctions
    {
        // Forbidden directory/file values
        protected const string FORBIDDENFILESYSTEMVALUES = @"\/:*?""<>|&%.'#[]";

        /// <summary>
        /// Select data from DB based on value of CodeName.
        /// </summary>
        /// <param name="forumDataClass">Forum object</param>
        /// <returns>DataSet</returns>
        public static DataSet SelectByCodeName(DataClass forumDataClass, string codeName)
        {
            DataSet ds = null;
            string[,] parameters = new string[1, 3];

            parameters[0, 0] = "@CodeName";
            parameters[0, 1] = codeName;

            // The query name is built from the class name, so each DataClass needs its own
            // SelectByCodeName query.
            ds = forumDataClass.Connection.ExecuteQuery(forumDataClass.ClassName + ".SelectByCodeName", parameters);

            return ds;
        }

        /// <summary>
        /// Select data from DB based on value of ID path.
        /// </summary>
        /// <param name="forumDataClass">Forum object</param>
        /// <returns>DataSet</returns>
        public static DataSet SelectByIDPath(DataClass forumDataClass, string idPath)
        {
            DataSet ds = null;
            string[,] parameters = new string[1, 3];

            parameters[0, 0] = "@IDPath";
            parameters[0, 1] = idPath;

            // Built from the class name like SelectByCodeName; ForumPost uses it to load posts by
            // ID path.
            ds = forumDataClass.Connection.ExecuteQuery(forumDataClass.ClassName + ".SelectByIDPath", parameters);

            return ds;
        }

                /// <summary>
        /// Gets ID (integer) from code name. 
        /// </summary>
        /// <param name="forumDataClass">Forum object</param>
        /// <param name="codeName">Code name of desired object</param>
        public static int GetIDByCodeName(DataClass forumDataClass, string codeName)
        {
            // Runs on the data class's own connection.
            return GetIDByCodeName(forumDataClass.ClassName, codeName, forumDataClass.Connection);
        }


        /// <summary>
        /// Gets ID (integer) from code name. 
        /// </summary>
        /// <param name="forumClassName">Name of Forum class</param>
        /// <param name="codeName">Code name of desired object</param>
        /// <param name="conn">GeneralConnection object</param>
        public static int GetIDByCodeName(string forumClassName, string codeName, GeneralConnection conn)
        {
            int resultId = 0;
            DataTable dt = null;
            string[,] parameters = new string[1, 3];

            // Get ID of object
            parameters[0, 0] = "@CodeName";
            parameters[0, 1] = codeName;

            dt = conn.ExecuteQuery(forumClassName + ".GetIDByCodeName", parameters).Tables[0];
            if (dt.Rows.Count > 0)
            {
                // Only the first column of the first row is read. If several rows match, the rest
                // are ignored.
                resultId = Convert.ToInt32(dt.Rows[0][0]);
            }
            else
            {
                // int.MinValue means no match. Callers compare against it rather than against 0.
                resultId = Int32.MinValue;
            }
            return resultId;
        }


        /// <summary>
        /// Gets code name (string) from ID. 
        /// </summary>
        /// <param name="forumDataClass">Forum object</param>
        /// <param name="id">ID of desired object</param>
        public static string GetCodeNameByID(DataClass forumDataClass, int id)
        {
            return GetCodeNameByID(forumDataClass.ClassName, id, forumDataClass.Connection);
        }


        /// <summary>
        /// Gets code name (string) from ID. 
        /// </summary>
        /// <param name="forumClassName">Name of Forum class</param>
        /// <param name="id">ID of desired object</param>
        /// <param name="conn">GeneralConnection object</param>
        public static string GetCodeNameByID(string forumClassName, int id, GeneralConnection conn)
        {
            string resultValue = null;
            DataTable dt = null;
            object[,] parameters = new object[1, 3];

            // Get code name of object
            parameters[0, 0] = "@ID";
            parameters[0, 1] = id;

            dt = conn.ExecuteQuery(forumClassName + ".GetCodeNameByID", parameters).Tables[0];
            if (dt.Rows.Count > 0)
            {
                resultValue = Convert.ToString(dt.Rows[0][0]);
            }
            else
            {
                // A missing ID gives an empty string, never null.
                resultValue = "";
            }
            return resultValue;
        }


        /// <summary>
        /// Normalize/fix CodeName value, every forbidden character replace by specified replacement character.
        /// </summary>
        /// <param name="codeName">CodeName</param>
        /// <returns>Normalized CodeName</returns>
        public static string NormalizeCodeName(string codeName)
        {
            // Diacritics are removed first, so letters with accents become plain letters instead
            // of being treated as forbidden.
            codeName = RemoveDiacritic(codeName);

            string forbidden = GetForbiddenCharacters();
            string repChar = System.Configuration.ConfigurationManager.AppSettings["CMSForbiddenCharactersReplacement"];

            // Set default replace character
            if ((repChar != null) && (repChar.Trim() != ""))
            {
                repChar = repChar.Substring(0, 1);
            }
            else
            {
                repChar = "_";
            }

            for (int i = 0; i <= forbidden.Length - 1; i++)
            {
                // Case-sensitive replace of every occurrence, starting at position 1. Example:
                // "a/b.c" becomes "a_b_c" with the default replacement.
                codeName = Strings.Replace(codeName, Convert.ToString(forbidden[i]), repChar, 1, -1, CompareMethod.Binary);
            }

            return codeName;
        }

        /// <summary>
        /// Make sure the CodeName is unique and change it if required.
        /// </summary>
        /// <param name="forumDataClass">Forum object</param>
        /// <param name="objectID">ID of current object relative to passed codename</param>
        /// <param name="codeName">CodeName</param>
        /// <returns>Modified unique CodeName</returns>
        public static string EnsureUniqueCodeName(DataClass forumDataClass, int objectID, string codeName)
        {
            DataTable dt = null;
            string[,] parameters = new string[1, 3];

            // Get code names that similar like parameterized code name
            parameters[0, 0] = "@CodeName";
            parameters[0, 1] = codeName;

            // The query is expected to return rows sorted by their number column, which
            // GetMinimalUnusedNumber requires.
            dt = forumDataClass.Connection.ExecuteQuery(forumDataClass.ClassName + ".SelectSimilarCodeNamesNumbers", parameters).Tables[0];
            // Only the first row's ID is compared with objectID, so the rename is skipped when the
            // object itself holds the first match.
            if ((dt.Rows.Count > 0) && (Convert.ToInt32(dt.Rows[0][0]) != objectID))
            {
                // Get first unused number
                int usedNumber = GetMinimalUnusedNumber(dt);
                // Zero is the bare name and gets no suffix. Example: if 0 and 1 are taken, 2 is
                // free and "news" becomes "news(2)".
                if (usedNumber != 0)
                {
                    codeName += "(" + Convert.ToString(usedNumber) + ")";
                }
            }

            return codeName;
        }


        /// <summary>
        /// Removes diacritic.
        /// </summary>
        /// <param name="str">Text with diacritic characters</param>
        /// <returns>Text w/o diacritic characters</returns>
        public static string RemoveDiacritic(string str)
        {
            const string charsDiacritic = "áäčďéěíľĺňóôöőŕšťúůüűýřž" + "ÁÄČĎÉĚÍĽĹŇÓÔÖŐŔŠŤÚŮÜŰÝŘŽ";
            const string charsNewValue = "aacdeeillnoooorstuuuuyrz" + "AACDEEILLNOOOORSTUUUUYRZ";

            // Works one character at a time. A character's position in the first table picks its
            // replacement from the second; all other characters pass through unchanged. A null
            // string throws here.
            StringBuilder result = new StringBuilder(str.Length);
            foreach (char ch in str)
            {
                char c = ch;
                int i = charsDiacritic.IndexOf(c);
                if (i > -1)
                {
                    result.Append(charsNewValue[i]);
                }
                else
                {
                    result.Append(c);
                }
            }
            return result.ToString();
        }

        /// <summary>
        /// Gets a minimal number that is unused. 
        /// </summary>
        /// <param name="table">Sorted DataTable with integer column</param>
        /// <returns>The first missing number, start from 0.</returns>
        /// <remaks><para>Have to be sorted at specified column.</para>
        /// <para>Null rows are before non-null rows.</para></remaks>
        /// <example>List of integers {0, 1, 3, 5, 6} returns number 2.</example>
        public static int GetMinimalUnusedNumber(DataTable table)
        {
            int usedNumber;
            int actualNumber = 0;
            // Reads column 1. A row whose number differs from its index marks the first gap.
            // Example: {0, 1, 3} returns 2.
            for (usedNumber = 0; usedNumber <= table.Rows.Count - 1; usedNumber++)
            {
                actualNumber = Convert.ToInt32(table.Rows[usedNumber][1]);
                if (actualNumber == usedNumber)
                {
                    // If there is no gap, the result is one past the last row: {0, 1, 2} returns
                    // 3, and an empty table returns 0.
                    actualNumber++;
                }
                else
                {
                    actualNumber = usedNumber;
                    break;
                }
            }
            return actualNumber;
        }

        /// <summary>
        /// Gets a number that is after last used. 
        /// </summary>
        /// <param name="table">Sorted DataTable with integer column</param>
        /// <returns>Number is after last item</returns>
        /// <remaks><para>Have to be sorted at specified column.</para>
        /// <para>Null rows are before non-null rows.</para></remaks>
        /// <example>List of integers {0, 1, 3, 5, 6} returns number 7.</example>
        public static int GetAfterLastUsedNumber(DataTable table)
        {
            int usedNumber;
            // Reads column 0 of the last row, so the table must be sorted and not empty; an empty
            // table throws.
            usedNumber = Convert.ToInt32(table.Rows[table.Rows.Count - 1][0]) + 1;
            return usedNumber;
        }

        /// <summary>
        /// Logs given event.
        /// </summary>
        /// <param name="eventType">Event type</param>
        /// <param name="source">Event source</param>
        /// <param name="eventCode">Event code</param>
        /// <param name="nodeId">Node id</param>
        /// <param name="nodeNamePath">Node name path</param>
        public static void LogEvent(string eventType, string source, string eventCode, int nodeId, string nodeNamePath, string eventDescription)
        {
            // Opens its own connection, separate from the caller's.
            GeneralConnection conn = new GeneralConnection();
            Kentico.CMS.EventLog.EventLogProvider logProvider = new Kentico.CMS.EventLog.EventLogProvider(conn);
            // Needs a current HTTP request for the user name and host address, so it cannot run
            // outside a web request.
            logProvider.LogEvent(eventType, DateAndTime.Now, source, eventCode, conn.UserID, System.Web.HttpContext.Current.User.Identity.Name, nodeId, nodeNamePath, System.Web.HttpContext.Current.Request.UserHostAddress, eventDescription);
        }

        /// <summary>
        /// Returns a string that contains all forbidden characters.
        /// </summary>
        public static string GetForbiddenCharacters()
        {
            // Is there any other forbidden character on file system specified by user?
            return FORBIDDENFILESYSTEMVALUES + System.Configuration.ConfigurationManager.AppSettings["CMSForbiddenFileSystemCharacters"];
        }
        /// <summary>
        /// Filter modes for statement.
        /// </summary>
        public enum SelectionTypeEnum
        {
            /// <summary>
            /// Zero means no filter.
            /// </summary>
            NotSpecified = 0,
            ByID = 1,
            ByCodeName = 2,
            ByIDPath = 3,
            InsertNewByForumGroupID = 4,
            InsertNewByForumGroupCodeName = 5
        }
    }
}
