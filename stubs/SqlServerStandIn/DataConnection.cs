// Stand-in for Microsoft SQL Server, which cannot run here: the project's IDataConnection
// (chosen by the setting CMSDataConnectionAssembly = "SqlServerStandIn") running the project's
// T-SQL on a SQLite file (CMSConnectionString "Data Source=<file>", a relative file being read
// from the application's root) through Mono.Data.Sqlite. It rewrites the T-SQL forms that the
// project's own code and scripts write ([names], N'...', TOP n, @@IDENTITY, GETDATE(), IDENTITY
// columns, CREATE PROCEDURE ...) and hands everything else to SQLite unchanged. Procedures are
// kept in the table StandIn_Procedure and run with the parameters of the call.
// Run as a program it creates the database from the CMS scripts folder when it is missing:
//   mono SqlServerStandIn.exe <database file> <scripts folder>
using System;
using System.Collections;
using System.Data;
using System.IO;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;
using Kentico.CMS.IDataConnectionLibrary;
using Kentico.CMS.MetadataEngine;

namespace SqlServerStandIn
{
    public class DataConnection : IDataConnection
    {
        protected SqliteConnection mNativeConnection;
        protected string mConnectionString;
        protected SqliteTransaction mTransaction;

        public virtual IDbConnection NativeConnection
        {
            get
            {
                if (mNativeConnection == null)
                {
                    mNativeConnection = new SqliteConnection();
                }
                return mNativeConnection;
            }
            set { mNativeConnection = (SqliteConnection)value; }
        }

        public virtual string ConnectionString
        {
            get { return mConnectionString; }
            set { mConnectionString = value; }
        }

        /// <summary>
        /// Returns the database file that the connection string names.
        /// </summary>
        public static string GetDatabaseFile(string connectionString)
        {
            Match m = Regex.Match(connectionString + "", @"Data Source\s*=\s*([^;]+)", RegexOptions.IgnoreCase);
            if (!m.Success)
            {
                throw new Exception("SqlServerStandIn: the connection string names no 'Data Source=<file>'.");
            }
            string file = m.Groups[1].Value.Trim();
            if (Path.IsPathRooted(file))
            {
                return file;
            }
            // An ASP.NET application's domain has the application's root as its base folder.
            return Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, file.TrimStart('~', '/')));
        }

        public virtual void Open()
        {
            // As the SQL Server provider: opening an open connection does nothing.
            if (!IsOpen())
            {
                NativeConnection.ConnectionString = "Data Source=" + GetDatabaseFile(ConnectionString);
                NativeConnection.Open();
                new SqliteCommand("PRAGMA busy_timeout = 10000", mNativeConnection).ExecuteNonQuery();
            }
        }

        public virtual void Close()
        {
            NativeConnection.Close();
        }

        public virtual bool IsOpen()
        {
            return NativeConnection.State == ConnectionState.Open;
        }

        public virtual void BeginTransaction()
        {
            if (mTransaction == null)
            {
                // Deferred, as SQL Server takes its locks with the statements: until this
                // transaction writes, other connections may write.
                mTransaction = mNativeConnection.BeginTransaction(true);
            }
        }

        public virtual void CommitTransaction()
        {
            if (mTransaction != null)
            {
                mTransaction.Commit();
                mTransaction = null;
            }
        }

        public virtual void RollbackTransaction()
        {
            if (mTransaction != null)
            {
                mTransaction.Rollback();
                mTransaction = null;
            }
        }

        public virtual bool IsTransaction()
        {
            return mTransaction != null;
        }

        public virtual object GetBlobType()
        {
            return SqlDbType.Image;
        }

        /// <summary>
        /// Runs the query (or the named procedure) and returns one table for each statement that
        /// returns rows, as SqlDataAdapter.Fill does.
        /// </summary>
        public virtual DataSet ExecuteQuery(string queryText, object[,] queryParams, MetadataQueryTypeEnum queryType)
        {
            bool opened = false;
            if (!IsOpen())
            {
                Open();
                opened = true;
            }
            try
            {
                if (queryType == MetadataQueryTypeEnum.StoredProcedure)
                {
                    queryText = GetProcedureBody(queryText);
                }
                DataSet ds = new DataSet();
                foreach (string statement in Translate(queryText))
                {
                    RunStatement(statement, queryParams, ds);
                }
                return ds;
            }
            catch (SqliteException ex)
            {
                throw new Exception("SqlServerStandIn.ExecuteQuery: Query: " + queryText + ": caused exception: " + ex.Message);
            }
            finally
            {
                if (opened)
                {
                    Close();
                }
            }
        }

        protected virtual void RunStatement(string statement, object[,] queryParams, DataSet ds)
        {
            Match proc = Regex.Match(statement, @"^\s*CREATE\s+PROC(EDURE)?\s+(\[?\w+\]?\.)?\[?(\w+)\]?(.*?)\bAS\b(.*)$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
            if (proc.Success)
            {
                new SqliteCommand("CREATE TABLE IF NOT EXISTS StandIn_Procedure (Name TEXT PRIMARY KEY COLLATE NOCASE, Body TEXT)", mNativeConnection, mTransaction).ExecuteNonQuery();
                SqliteCommand save = new SqliteCommand("INSERT OR REPLACE INTO StandIn_Procedure (Name, Body) VALUES (@Name, @Body)", mNativeConnection, mTransaction);
                save.Parameters.Add(new SqliteParameter("@Name", proc.Groups[3].Value));
                save.Parameters.Add(new SqliteParameter("@Body", proc.Groups[5].Value));
                save.ExecuteNonQuery();
                return;
            }

            SqliteCommand cmd = new SqliteCommand(statement, mNativeConnection, mTransaction);
            if (queryParams != null)
            {
                for (int i = queryParams.GetLowerBound(0); i <= queryParams.GetUpperBound(0); i++)
                {
                    Match used = Regex.Match(statement, Regex.Escape(Convert.ToString(queryParams[i, 0])) + @"(?!\w)", RegexOptions.IgnoreCase);
                    if (used.Success && !cmd.Parameters.Contains(used.Value))
                    {
                        cmd.Parameters.Add(new SqliteParameter(used.Value, GetParameterValue(queryParams[i, 1])));
                    }
                }
            }
            using (SqliteDataReader reader = cmd.ExecuteReader())
            {
                if (reader.FieldCount == 0)
                {
                    return;
                }
                DataTable table = ds.Tables.Add(ds.Tables.Count == 0 ? "Table" : "Table" + ds.Tables.Count);
                for (int i = 0; i < reader.FieldCount; i++)
                {
                    string name = reader.GetName(i);
                    // SQL Server's int is SQLite's INTEGER (an IDENTITY column) and a 64-bit value.
                    // An expression has no declared type in SQLite and its field type would follow
                    // the first row (none in an empty result): it is typed object, so that results
                    // of one query merge whether or not they are empty.
                    string declared = reader.GetDataTypeName(i).ToLower();
                    Type type = declared == "integer" ? typeof(int) : (declared == "" ? typeof(object) : reader.GetFieldType(i));
                    while (table.Columns.Contains(name))
                    {
                        name += "1";
                    }
                    table.Columns.Add(name, type);
                }
                object[] values = new object[reader.FieldCount];
                while (reader.Read())
                {
                    reader.GetValues(values);
                    table.Rows.Add(values);
                }
            }
        }

        protected static object GetParameterValue(object value)
        {
            if (value == null)
            {
                return DBNull.Value;
            }
            if (value is Enum)
            {
                return Convert.ToInt32(value);
            }
            if (value is bool)
            {
                return (bool)value ? 1 : 0;
            }
            if (value is Guid)
            {
                return value.ToString();
            }
            return value;
        }

        protected virtual string GetProcedureBody(string name)
        {
            SqliteCommand cmd = new SqliteCommand("SELECT Body FROM StandIn_Procedure WHERE Name = @Name", mNativeConnection, mTransaction);
            cmd.Parameters.Add(new SqliteParameter("@Name", Regex.Replace(name, @"^(\[?dbo\]?\.)|[\[\]]", "")));
            object body = null;
            try
            {
                body = cmd.ExecuteScalar();
            }
            catch (SqliteException)
            {
                // No procedure was created yet.
            }
            if (body == null)
            {
                throw new Exception("SqlServerStandIn: Could not find stored procedure '" + name + "'.");
            }
            return Convert.ToString(body);
        }

        #region "T-SQL"

        /// <summary>
        /// Rewrites the T-SQL text into SQLite statements, one for each statement of the text.
        /// </summary>
        public static ArrayList Translate(string sql)
        {
            // String literals are set aside, so that no rewriting touches them.
            ArrayList literals = new ArrayList();
            string masked = Regex.Replace(sql, @"--[^\n]*|/\*.*?\*/|N?'(?:[^']|'')*'", delegate(Match m)
            {
                if (m.Value.StartsWith("--") || m.Value.StartsWith("/*"))
                {
                    return " ";
                }
                literals.Add(m.Value.StartsWith("N") ? m.Value.Substring(1) : m.Value);
                return "\u0001" + (literals.Count - 1) + "\u0001";
            }, RegexOptions.Singleline);

            ArrayList statements = new ArrayList();
            // A procedure's body is kept whole.
            string[] parts = Regex.IsMatch(masked, @"^\s*CREATE\s+PROC", RegexOptions.IgnoreCase) ? new string[] { masked } : SplitStatements(masked);
            foreach (string part in parts)
            {
                string s = TranslateStatement(part);
                if (s.Trim() == "")
                {
                    continue;
                }
                statements.Add(Regex.Replace(s, "\u0001(\\d+)\u0001", delegate(Match m) { return (string)literals[int.Parse(m.Groups[1].Value)]; }));
            }
            return statements;
        }

        /// <summary>
        /// Splits a batch at ';' and at each line that begins another statement outside brackets.
        /// </summary>
        static readonly Regex StatementStart = new Regex(@"\G\s*(CREATE|INSERT|UPDATE|DELETE|DROP|ALTER|TRUNCATE|SET\s+(IDENTITY_INSERT|NOCOUNT|ANSI_NULLS|QUOTED_IDENTIFIER))\b", RegexOptions.IgnoreCase);

        static string[] SplitStatements(string batch)
        {
            ArrayList parts = new ArrayList();
            int depth = 0;
            int start = 0;
            for (int i = 0; i < batch.Length; i++)
            {
                if (batch[i] == '(') depth++;
                if (batch[i] == ')') depth--;
                bool split = batch[i] == ';' || (batch[i] == '\n' && depth == 0 && StatementStart.Match(batch, i + 1).Success);
                if (split)
                {
                    parts.Add(batch.Substring(start, i - start));
                    start = i + 1;
                }
            }
            parts.Add(batch.Substring(start));
            return (string[])parts.ToArray(typeof(string));
        }

        static string TranslateStatement(string s)
        {
            const RegexOptions ic = RegexOptions.IgnoreCase;
            if (Regex.IsMatch(s, @"^\s*SET\s+(IDENTITY_INSERT|NOCOUNT|ANSI_NULLS|QUOTED_IDENTIFIER)\b", ic))
            {
                return "";
            }
            s = Regex.Replace(s, @"(\[dbo\]|\bdbo)\.", "", ic);
            s = Regex.Replace(s, @"@@IDENTITY|SCOPE_IDENTITY\s*\(\s*\)", "last_insert_rowid()", ic);
            s = Regex.Replace(s, @"\bGETDATE\s*\(\s*\)", "datetime('now', 'localtime')", ic);
            s = Regex.Replace(s, @"\bISNULL\s*\(", "IFNULL(", ic);
            s = Regex.Replace(s, @"\bLEN\s*\(", "LENGTH(", ic);
            s = Regex.Replace(s, @"\bNEWID\s*\(\s*\)", "lower(hex(randomblob(16)))", ic);
            s = Regex.Replace(s, @"\bCONVERT\s*\(\s*(\w+(\s*\(\s*\w+\s*\))?)\s*,\s*([^(),]+)\)", "CAST($3 AS $1)", ic);
            s = Regex.Replace(s, @"^(\s*)DELETE\s+(?!FROM\b)", "$1DELETE FROM ", ic);
            // '+' beside a string literal joins strings.
            s = Regex.Replace(s, "(\u0001\\d+\u0001)\\s*\\+", "$1 ||");
            s = Regex.Replace(s, "\\+\\s*(\u0001\\d+\u0001)", "|| $1");

            if (Regex.IsMatch(s, @"^\s*CREATE\s+TABLE\b", ic))
            {
                bool identity = Regex.IsMatch(s, @"\bIDENTITY\b", ic);
                s = Regex.Replace(s, @"\b(big)?int\s+IDENTITY\s*(\(\s*\d+\s*,\s*\d+\s*\))?(\s+NOT\s+NULL)?(\s+PRIMARY\s+KEY)?(\s+(NON)?CLUSTERED)?", "INTEGER PRIMARY KEY AUTOINCREMENT", ic);
                if (identity)
                {
                    s = Regex.Replace(s, @",\s*(CONSTRAINT\s+\S+\s+)?PRIMARY\s+KEY\s+(NON)?(CLUSTERED\s*)?\([^)]*\)", "", ic);
                }
                s = Regex.Replace(s, @"\b(NON)?CLUSTERED\b|\b(TEXTIMAGE_)?ON\s+\[PRIMARY\]", "", ic);
                // SQL Server compares text without regard to case.
                s = Regex.Replace(s, @"\b(n?varchar|n?char|n?text)\b(\s*\(\s*(\d+|max)\s*\))?", "$0 COLLATE NOCASE", ic);
            }

            // TOP n becomes LIMIT n at the end of its SELECT (the closing bracket of a subquery).
            Match top;
            while ((top = Regex.Match(s, @"\bSELECT(\s+DISTINCT)?\s+TOP\s*\(?\s*(\d+)\s*\)?", ic)).Success)
            {
                int depth = 0;
                int end = top.Index + top.Length;
                for (; end < s.Length; end++)
                {
                    if (s[end] == '(') depth++;
                    if (s[end] == ')' && depth-- == 0) break;
                }
                s = s.Substring(0, top.Index) + "SELECT" + top.Groups[1].Value + " " + s.Substring(top.Index + top.Length, end - top.Index - top.Length) + " LIMIT " + top.Groups[2].Value + s.Substring(end);
            }
            return s;
        }

        #endregion

        /// <summary>
        /// Creates the database file from the scripts that the list files of the scripts folder
        /// name, in the order of the installer.
        /// </summary>
        public static void CreateDatabase(string databaseFile, string scriptsFolder)
        {
            DataConnection conn = new DataConnection();
            conn.ConnectionString = "Data Source=" + Path.GetFullPath(databaseFile);
            conn.Open();
            conn.BeginTransaction();
            foreach (string list in new string[] { "createDBObjects.txt", "insertDefaultData.txt", "webproject.txt" })
            {
                if (!File.Exists(Path.Combine(scriptsFolder, list)))
                {
                    continue;
                }
                foreach (string script in File.ReadAllLines(Path.Combine(scriptsFolder, list)))
                {
                    if (script.Trim() == "")
                    {
                        continue;
                    }
                    conn.ExecuteQuery(File.ReadAllText(Path.Combine(scriptsFolder, script.Trim())), null, MetadataQueryTypeEnum.SQLQuery);
                }
            }
            conn.CommitTransaction();
            conn.Close();
        }

        public static int Main(string[] args)
        {
            if (args.Length != 2)
            {
                Console.Error.WriteLine("usage: mono SqlServerStandIn.exe <database file> <scripts folder>");
                return 2;
            }
            if (!File.Exists(args[0]))
            {
                CreateDatabase(args[0], args[1]);
            }
            return 0;
        }
    }
}
