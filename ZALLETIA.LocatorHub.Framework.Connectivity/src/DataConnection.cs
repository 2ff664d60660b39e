/*
 * Wraps one ADO.NET connection to SQL Server, Oracle or SQLite, plus an optional transaction, and
 * hides the differences between their SQL dialects behind one set of methods. The static
 * OpenDatabaseConnection factories decrypt the connection string when the helper reports it as
 * encrypted, open the provider connection, and mark it as owned so that Dispose closes it.
 * Wrappers built from a caller's connection or transaction leave that connection open. Almost
 * every member switches on TypeOfConnection, which is read from the runtime type of the wrapped
 * connection, to emit dialect-specific SQL fragments or DDL, or to query that engine's catalog.
 * Statements are written with neutral ::COLn placeholders, which BuildCommand and
 * BuildPreparedCommand rewrite into the provider's parameter syntax while attaching the current
 * transaction and DefaultCommandTimeout, so a transaction must be started before the commands
 * meant to join it are built.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Data;
using System.Xml.XPath;
using System.Data.OleDb;
using System.Data.OracleClient;
using System.Data.SqlClient;
using System.Data.SQLite;
using System.Data.Common;

namespace ZALLETIA.LocatorHub.Framework.Connectivity
{
   public class DataConnection : IDisposable, IDataConnection 
    {
        /// <summary>
        /// The wrapped provider connection. Its concrete class (SqlConnection, OracleConnection or
        /// SQLiteConnection) is what TypeOfConnection reports, so it selects the branch taken by
        /// the dialect-specific methods; any other class, or null, yields Unknown.
        /// </summary>
        private IDbConnection _Connection;
        /// <summary>
        /// The transaction that commands built from now on join, or null when none is open.
        /// BuildCommand and BuildPreparedCommand cast it to the provider's own transaction type, so
        /// it must come from the same provider as _Connection.
        /// </summary>
        private IDbTransaction _Transaction;
        //We have an option to pass in a transaction
        private int _DefaultCommandTimeout;
        /// <summary>
        /// Set once cleanup has run, so a second Dispose call returns without touching the
        /// connection again.
        /// </summary>
        private bool disposed = false;
        /// <summary>
        /// Set to true by the OpenDatabaseConnection factory, which created and opened the
        /// connection itself. The constructors leave it false, so by default a wrapper around a
        /// caller's connection does not close it on Dispose. Because the field is internal, other
        /// code in the same assembly can also set it.
        /// </summary>
        internal bool _ShouldDisposeConnection;

        /// <summary>
        /// Wraps an existing connection as it is. The connection is not opened here and ownership
        /// is not taken, so the caller stays responsible for opening and closing it.
        /// TypeOfConnection is derived from its runtime class.
        /// </summary>
        public DataConnection(IDbConnection innerConnection)
        {
            _Connection = innerConnection;
        }

        /// <summary>
        /// Adopts both the transaction and the connection it belongs to, so every command built
        /// afterwards is enlisted in that transaction. Because _Transaction is already set,
        /// StartTransaction throws until the transaction is committed or rolled back through this
        /// wrapper.
        /// </summary>
        public DataConnection(IDbTransaction innerTransaction)
        {
            _Connection = innerTransaction.Connection;
            _Transaction = innerTransaction;
        }

        #region IDisposable Members
        /// <summary>
        /// Public disposal entry point. It runs the managed cleanup once and then tells the garbage
        /// collector that this object needs no finalization.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
             GC.SuppressFinalize(this);
        }
        #endregion
        #region IDisposable Members
        /// <summary>
        /// Does the actual cleanup. When called with disposing true and the connection is owned,
        /// the connection is closed, disposed and cleared. Exceptions from that step do not
        /// propagate, and disposed is set either way, so disposal completes even if closing fails.
        /// The transaction field is left as it is.
        /// </summary>
        private void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                // Here you need to dispose the managed resources held by your class
                if (disposing)
                {
                    if(_ShouldDisposeConnection)
                    {
                        try
                        {
                            if (_Connection != null)
                            {
                                _Connection.Close();
                            }
                            _Connection.Dispose();
                            // Clearing the field makes InnerConnection return null after an owned
                            // connection has been released, and makes TypeOfConnection report
                            // Unknown from then on.
                            _Connection = null;
                        }
                        catch (Exception ex)
                        {
                            
                        }
                    }
                }
                // Indicate that we've cleaned everything up
                this.disposed = true;
            }
        }
        #endregion
        /// <summary>
        /// Builds an owned, open wrapper for the requested provider. The connection is opened
        /// before the wrapper is created, so if Open throws, the exception reaches the caller and
        /// no wrapper is returned. Callers should dispose the result, which closes the connection
        /// because _ShouldDisposeConnection is set.
        /// </summary>
        public static DataConnection OpenDatabaseConnection(string inConnectionString, ConnectionType inConnectionType)
        {
            //First check to see if we are using an obfuscated connection string
            if(ZALLETIA.LocatorHub.Framework.Connectivity.ObfuscatedConnectionStringHelper.IsEncrypted(inConnectionString))
            {
                // The decrypted text replaces the argument, so the provider constructor receives
                // the plain connection string.
                inConnectionString = ZALLETIA.LocatorHub.Framework.Connectivity.ObfuscatedConnectionStringHelper.DecryptConnectionString(inConnectionString);
            }

            switch (inConnectionType)
            {
                case ConnectionType.Oracle:
                    var myConnection = new OracleConnection(inConnectionString);
                    myConnection.Open();
                    var dataConnection= new DataConnection(myConnection);
                    // Marks the connection as owned by the wrapper, so Dispose will close and
                    // dispose it; the SQL Server and SQLite cases below do the same.
                    dataConnection._ShouldDisposeConnection = true;
                    return dataConnection;
                case ConnectionType.SqlServer:
                    var myConnection2 = new SqlConnection(inConnectionString);
                    myConnection2.Open();
                    var dataconnection2= new DataConnection(myConnection2);
                    dataconnection2._ShouldDisposeConnection = true;
                    return dataconnection2;
                case ConnectionType.SqlLite:
                    var myConnection3 = new SQLiteConnection(inConnectionString);
                    myConnection3.Open();
                    var dataconnection3 = new DataConnection(myConnection3);
                    dataconnection3._ShouldDisposeConnection = true;
                    return dataconnection3;
                // ConnectionType.Unknown, or any other value, throws before any connection object
                // is created.
                default: throw new Exception("Unrecognised Database Type");
            }
        }

         /// <summary>
         /// Chooses the provider from a prefix on the string itself. After decryption the string is
         /// trimmed and compared in upper case, the prefix is cut off, and the rest goes to the
         /// typed overload. Example: "  sqlserver:Data Source=x" trims to "sqlserver:Data
         /// Source=x", matches SQLSERVER:, and Substring(10) passes "Data Source=x" on with
         /// ConnectionType.SqlServer.
         /// </summary>
         public static DataConnection OpenDatabaseConnection(string inConnectionString)
        {

            //Slight cheat here, figure out which database type from the connection string that has been provided

            ///First check to see if we are using an obfuscated connection string
            if(ZALLETIA.LocatorHub.Framework.Connectivity.ObfuscatedConnectionStringHelper.IsEncrypted(inConnectionString))
            {
                // Decryption happens before the prefix test, so the prefix may be part of the
                // encrypted text. The typed overload checks the remaining string for encryption
                // again.
                inConnectionString = ZALLETIA.LocatorHub.Framework.Connectivity.ObfuscatedConnectionStringHelper.DecryptConnectionString(inConnectionString);
            }

            //return a new Connection
            if (inConnectionString.ToUpper().Trim().StartsWith("ORACLE:"))
            {
                // 7 is the length of "ORACLE:", so the cut starts right after the colon of the
                // trimmed string.
                return DataConnection.OpenDatabaseConnection(inConnectionString.Trim().Substring(7), ConnectionType.Oracle);
             }
            else if (inConnectionString.ToUpper().Trim().StartsWith("SQLSERVER:"))
            {
                // 10 is the length of "SQLSERVER:".
                return DataConnection.OpenDatabaseConnection(inConnectionString.Trim().Substring(10), ConnectionType.SqlServer);
            }
            else if (inConnectionString.ToUpper().Trim().StartsWith("SQLLITE:"))
            {
                // 8 is the length of "SQLLITE:", the spelling used for SQLite throughout this
                // class.
                return DataConnection.OpenDatabaseConnection(inConnectionString.Trim().Substring(8), ConnectionType.SqlLite);
            }
            // An unrecognised or missing prefix returns null rather than throwing, so callers must
            // test the result before using it.
            return null;
        }
      
        /// <summary>
        /// Timeout in seconds, copied onto each command when BuildCommand or BuildPreparedCommand
        /// creates it. It starts at 0, which for SqlCommand means no time limit. A change affects
        /// only commands built afterwards; prepared commands built earlier keep the value they were
        /// given.
        /// </summary>
        public int DefaultCommandTimeout
        {
            get
            {
                return _DefaultCommandTimeout;
            }
            set
            {
                _DefaultCommandTimeout = value;
            }
        }
        /// <summary>
        /// Exposes the raw provider connection for callers that need provider features. It is null
        /// after an owned connection has been disposed.
        /// </summary>
        public IDbConnection InnerConnection
        {
            get
            {
                return _Connection;
            }
        }
      
        #region DataBase Specfic Functionality

        /// <summary>
        /// Recomputed on every access by testing the runtime class of _Connection. A null
        /// connection or any other provider class gives Unknown. For Unknown, most methods here
        /// return an empty string, null, false or an empty array, or do nothing.
        /// </summary>
        public ConnectionType TypeOfConnection
        {
            get
            {
                if (_Connection is SqlConnection)
                {
                    return ConnectionType.SqlServer;
                }
                else if (_Connection is OracleConnection)
                {
                    return ConnectionType.Oracle;
                }
                else if (_Connection is SQLiteConnection)
                {
                    return ConnectionType.SqlLite;
                }
                else
                {
                    return ConnectionType.Unknown;
                }

            }
        }

        /// <summary>
        /// Returns a complete call expression for a portable function. Arguments are pasted in as
        /// written, so each must already be valid SQL, such as a column name or a literal built
        /// with SqlStringExpression. InStr, IsNull and BitAnd read two arguments and the others
        /// read one; passing fewer throws IndexOutOfRangeException. Unlisted functions and Unknown
        /// connections give an empty string.
        /// </summary>
        public string FunctionExpansion (FunctionConversion inFunction, params string[] FunctionArguments)
        {

            //check we are expanding for Oracle or SqlServer
            switch (TypeOfConnection)
            {
                case ConnectionType.Oracle:

                    // Oracle examples: (Upper, "NAME") gives "UPPER(NAME)", and (IsNull, "X", "0")
                    // gives "NVL(X,0)".
                    switch (inFunction)
                    {
                        case FunctionConversion.InStr:
                            return "INSTR(" + FunctionArguments[0] + "," + FunctionArguments[1] + ")";
                        case FunctionConversion.Length:
                            return "LENGTH(" + FunctionArguments[0] + ")";
                        case FunctionConversion.IsNull:
                            return "NVL(" + FunctionArguments[0] + "," + FunctionArguments[1] +")";
                        case FunctionConversion.Lower:
                            return "LOWER(" + FunctionArguments[0] + ")";
                        case FunctionConversion.Upper:
                            return "UPPER(" + FunctionArguments[0] + ")";
                        case FunctionConversion.BitAnd:
                            return "BITAND(" + FunctionArguments[0] + "," + FunctionArguments[1] + ")";
                        default:
                            return "";

                    }

                    break;
                case ConnectionType.SqlServer:

                    switch (inFunction)
                    {
                        case FunctionConversion.InStr:
                            // CHARINDEX takes the sought text first and the searched text second,
                            // the reverse of INSTR, so the arguments are swapped. For example,
                            // (InStr, "NAME", "'A'") gives "INSTR(NAME,'A')" on Oracle and
                            // "CHARINDEX('A',NAME)" here. FunctionArguments[0] is the text
                            // searched in every dialect.
                            return "CHARINDEX(" + FunctionArguments[1] + "," + FunctionArguments[0] + ")";
                        case FunctionConversion.Length:
                            return "LEN(" + FunctionArguments[0] + ")";
                        case FunctionConversion.IsNull:
                            return "ISNULL(" + FunctionArguments[0] + "," + FunctionArguments[1] +")";
                        case FunctionConversion.Lower:
                            return "LOWER(" + FunctionArguments[0] + ")";
                        case FunctionConversion.Upper:
                            return "UPPER(" + FunctionArguments[0] + ")";
                        case FunctionConversion.BitAnd:
                            // SQL Server has no BITAND function, so the & operator is used
                            // instead, wrapped in parentheses so it acts as a single operand. For
                            // example, (BitAnd, "FLAGS", "4") gives "(FLAGS & 4)".
                            return "(" + FunctionArguments[0] + " & " + FunctionArguments[1] + ")";
                        default:
                            return "";

                    }

                    break;

                case ConnectionType.SqlLite:

                    switch (inFunction)
                    {
                        case FunctionConversion.InStr:
                            // Emits the same CHARINDEX form as SQL Server, with the sought text
                            // first and the searched text second.
                            return "CHARINDEX(" + FunctionArguments[1] + "," + FunctionArguments[0] + ")";
                        case FunctionConversion.Length:
                            return "LENGTH(" + FunctionArguments[0] + ")";
                        case FunctionConversion.IsNull:
                            // IFNULL fills the role that NVL and ISNULL fill in the other two
                            // dialects.
                            return "IFNULL(" + FunctionArguments[0] + "," + FunctionArguments[1] + ")";
                        case FunctionConversion.Lower:
                            return "LOWER(" + FunctionArguments[0] + ")";
                        case FunctionConversion.Upper:
                            return "UPPER(" + FunctionArguments[0] + ")";
                        case FunctionConversion.BitAnd:
                            // Uses the parenthesised & operator form, matching SQL Server rather
                            // than Oracle's BITAND.
                            return "(" + FunctionArguments[0] + " & " + FunctionArguments[1] + ")";
                        default:
                            return "";

                    }

                    break;

                default: //Unspoorted connection type
                    return "";
            }
        }

        /// <summary>
        /// If the Field within the SQL is a string. In Oracle, an empty string will be equal to NULL, in SqlServer it remains a different value
        /// This function will output the correct expression for checking if a string field is not null or empty for SqlServer and just not null for Oracle
        /// </summary>
        /// <param name="FieldName">Name of't field being checked</param>
        /// <returns>Expresion </returns>
        public string IsNotNullOrEmptyStringClause(string FieldName)
        {

            //check we are expanding for Oracle or SqlServer
            switch (TypeOfConnection)
            {
                case ConnectionType.Oracle:
                    return "(" + FieldName + " is not null)";
                case ConnectionType.SqlServer:
                    // Example: FieldName "ADDR" gives "(  (ADDR is not null) AND (ADDR <> '' ) )",
                    // so both NULL and empty values are excluded.
                    return "(  (" + FieldName + " is not null) AND (" + FieldName + " <> '' ) )";
                case ConnectionType.SqlLite:
                    // SQLite gets the null test alone, so empty strings still satisfy this clause
                    // there.
                    return "(" + FieldName + " is not null)";
                default: //Unspoorted connection type
                    return "";
            }
        }
        /// <summary>
        /// Returns just the function name, for callers that build the argument list themselves. It
        /// mirrors FunctionExpansion, except that BitAnd on SQL Server throws: that dialect offers
        /// only the &amp; operator, which has no name to return.
        /// </summary>
        public string FunctionName(FunctionConversion inFunction)
        {

            //check we are expanding for Oracle or SqlServer
            switch (TypeOfConnection)
            {
                case ConnectionType.Oracle:

                    switch (inFunction)
                    {
                        case FunctionConversion.InStr:
                            return "INSTR";
                        case FunctionConversion.Length:
                            return "LENGTH";
                        case FunctionConversion.IsNull:
                            return "NVL";
                        case FunctionConversion.Upper:
                            return "UPPER";
                        case FunctionConversion.Lower:
                            return "LOWER";
                        case FunctionConversion.BitAnd:
                            return "BITAND";
                        default:
                            return "";

                    }

                    break;
                case ConnectionType.SqlServer:

                    switch (inFunction)
                    {
                        case FunctionConversion.InStr:
                            return "CHARINDEX";
                        case FunctionConversion.Length:
                            return "LEN";
                        case FunctionConversion.IsNull:
                            return "ISNULL";
                        case FunctionConversion.Upper:
                            return "UPPER";
                        case FunctionConversion.Lower:
                            return "LOWER";
                        case FunctionConversion.BitAnd:
                            //According to spec, vbAnd is &, needs special treatment
                            throw new Exception("SqlServer does not support a function for BitAnd, use & operator instead.");
                        default:
                            return "";

                    }

                    break;

                case ConnectionType.SqlLite:

                    switch (inFunction)
                    {
                        case FunctionConversion.InStr:
                            return "CHARINDEX";
                        case FunctionConversion.Length:
                            return "LENGTH";
                        case FunctionConversion.IsNull:
                            return "IFNULL";
                        case FunctionConversion.Upper:
                            return "UPPER";
                        case FunctionConversion.Lower:
                            return "LOWER";
                        case FunctionConversion.BitAnd:
                            return "BITAND";
                        default:
                            return "";

                    }

                    break;

                default: //Unspoorted connection type
                    return "";
            }

        }

        /// <summary>
        /// Renders a date as a literal that the server will parse; the time is kept to whole
        /// seconds. DateTime.ToString(format) uses the current thread culture, so the month names
        /// in the SQL Server and SQLite forms, and the time separator in every form, come from that
        /// culture. The server must accept what is written. Unknown connections get an empty
        /// string.
        /// </summary>
        public string DateClause(DateTime inDate)
        {
            //check we are expanding for Oracle or SqlServer
            switch (TypeOfConnection)
            {
                case ConnectionType.Oracle:
                    // The .NET pattern d-M-yyyy HH:mm:ss is read back by the TO_DATE mask
                    // dd-MM-yyyy HH24:MI:SS. HH in .NET is the 24-hour hour, which matches HH24 in
                    // the mask.
                    return "TO_DATE('" + inDate.ToString("d-M-yyyy HH:mm:ss") + "', 'dd-MM-yyyy HH24:MI:SS')";
                case ConnectionType.SqlServer:
                     // Written as day, full month name and year, followed by the time, then cast
                     // to DATETIME on the server.
                     return "CAST(' " + inDate.ToString("d MMMM yyyy HH:mm:ss") + "' as DATETIME)";
                case ConnectionType.SqlLite:
                    // DATETIME() receives the same text layout as the SQL Server form.
                    return "DATETIME(' " + inDate.ToString("d MMMM yyyy HH:mm:ss") + "')";
                default: //Unspoorted connection type
                    return "";
            }
        }

        /// <summary>
        /// Maps a configuration string to ConnectionType, ignoring case. It uses the same names as
        /// the OpenDatabaseConnection prefixes, without the colon. So "SqlLite" is recognised, but
        /// "SQLite" upper-cases to SQLITE and gives Unknown. A null argument throws
        /// NullReferenceException from ToUpper.
        /// </summary>
        public static ConnectionType DecodeConnectionType (string inConnectionTypeAsString)
        {
            switch ( inConnectionTypeAsString.ToUpper())
            {
                case "ORACLE":
                    return ConnectionType.Oracle;
                case "SQLSERVER":
                    return ConnectionType.SqlServer;
                case "SQLLITE":
                    return ConnectionType.SqlLite;

            }

            return ConnectionType.Unknown;

        }

        /// <summary>
        /// Quotes text as a SQL string literal by doubling each single quote, so it's becomes
        /// 'it''s'. A null argument throws NullReferenceException.
        /// </summary>
        public string SqlStringExpression (string inText)
        {
            return "'" + inText.Replace("'","''") + "'";
        }

        /// <summary>
        /// Aliases a table for a FROM clause. Oracle does not accept AS before a table alias, so
        /// only a space is used there. For example, ("ADDR", "A") gives "ADDR A" on Oracle and
        /// "ADDR as A" on SQL Server. Unknown connections also get the AS form.
        /// </summary>
        public string TableShortCut (string inTableName, string inAbbrev)
        {
             switch (TypeOfConnection)
            {
                case ConnectionType.SqlServer:
                    return inTableName + " as " + inAbbrev;
                case ConnectionType.Oracle:
                    return inTableName + " " + inAbbrev;
                case ConnectionType.SqlLite:
                    return inTableName + " AS " + inAbbrev;
                default: //Unspoorted connection type
                    return inTableName + " as " + inAbbrev;
            }

        }

        /// <summary>
        /// Aliases a column in a select list. The branches match TableShortCut, and Oracle again
        /// gets the space-only form.
        /// </summary>
        public string FieldShortCut(string inFieldName, string inAbbrev)
        {
            switch (TypeOfConnection)
            {
                case ConnectionType.SqlServer:
                    return inFieldName + " as " + inAbbrev;
                case ConnectionType.Oracle:
                    return inFieldName + " " + inAbbrev;
                case ConnectionType.SqlLite:
                    return inFieldName + " as " + inAbbrev;
                default: //Unspoorted connection type
                    return inFieldName + " as " + inAbbrev;
            }
        }

        /// <summary>
        /// Converts LIKE predicates in a whole SQL statement into SQLite GLOB predicates; other
        /// dialects get the statement back unchanged. GLOB is case-sensitive, unlike SQLite's
        /// default LIKE, so the conversion changes how letters match. The pattern accepts doubled
        /// quotes inside the literal: WHERE N LIKE 'it''s%' becomes WHERE N GLOB 'it''s*'. The
        /// regex itself is case-sensitive, so a lower-case like is left alone.
        /// </summary>
        public string LikeCondition(string existingQuery)
        {
            // finalQuery starts as the input, so every dialect other than SQLite returns the
            // statement exactly as given.
            string finalQuery = existingQuery;
            switch (TypeOfConnection)
            {
                case ConnectionType.SqlLite:
                    // Only " LIKE " with surrounding spaces followed by a quoted pattern is
                    // converted, and the wildcards only inside that pattern, so a % or _ elsewhere
                    // in the statement (such as in a column name) is left alone.
                    finalQuery = System.Text.RegularExpressions.Regex.Replace(existingQuery, " LIKE ('(?:[^']|'')*')", m => " GLOB " + m.Groups[1].Value.Replace('%', '*').Replace('_', '?'));
                    break;
                default: //All other kinds of query
                    //do nothing
                    break;
            }    
            return finalQuery;
        }

        /// <summary>
        /// Delegates with createAdditionalLimitingQueries set to false.
        /// </summary>
        public string LikeCondition(string columnName, string queryString)
        {
            return LikeCondition(columnName, queryString, false);
        }

        /// <summary>
        /// Builds a single pattern predicate for one column. queryString is inserted as it is, so
        /// it must already be a quoted literal or a placeholder. Wildcards are converted toward the
        /// target dialect, so callers may write either style. For example, ("NAME", "'SM*'") gives
        /// "NAME LIKE 'SM%'" on Oracle and SQL Server and "NAME GLOB 'SM*'" on SQLite, and "'SM%'"
        /// gives the same two results.
        /// </summary>
        public string LikeCondition(string columnName, string queryString, bool createAdditionalLimitingQueries)
        {
            string returnString = string.Empty;
            switch (TypeOfConnection)
            {
                //For SQL Lite only
                case ConnectionType.SqlLite:
                    // GLOB uses * and ? as wildcards, so SQL-style % and _ are rewritten. A
                    // literal underscore in the text becomes ? as well.
                    returnString = string.Format("{0} GLOB {1}",columnName, queryString.Replace('%', '*').Replace('_', '?'));
                    break;
                default: //Default operation
                    // The reverse mapping: * and ? become % and _, which LIKE understands.
                    returnString = string.Format("{0} LIKE {1}",  columnName,queryString.Replace('*', '%').Replace('?', '_'));
                    break;
            }
            return returnString;
        }


        /// <summary>
        /// Method to add commas between strings in an array
        /// </summary>
        /// <param name="inStrings"></param>
        /// <returns></returns>
        private static string CommaAppend (string[] inStrings)
        {
            // Joins names with ", " for column and key lists. A separator is written only before a
            // non-empty entry that follows some text, so null and empty entries disappear. For
            // example, {"A", "", "B"} gives "A, B", {"", "A"} gives "A", and an empty array gives
            // "". A null array throws when the loop starts.
            StringBuilder s = new StringBuilder(256);
            s.Length = 0;
            foreach (string s1 in inStrings)
            {
                if (s.Length > 0)
                {
                    if (!string.IsNullOrEmpty(s1)) s.Append(", ");
                }
                s.Append(s1);
            }
            return s.ToString();
        }

        #endregion

        #region transactional methods
        
        /// <summary>
        /// Begins a transaction on the wrapped connection at the provider's default isolation
        /// level. Only one may be pending: a second call throws until CommitTransaction or
        /// RollbackTransaction clears the field.
        /// </summary>
        public void StartTransaction()
        {
            if (this._Transaction != null)
            {
                throw new Exception("There is already an open transaction pending on the connection");
            }

            // Commands pick up _Transaction when they are built, so commands and prepared commands
            // created before this call are not enlisted in the new transaction.
            _Transaction = _Connection.BeginTransaction();

        }

        /// <summary>
        /// Commits and releases the pending transaction, then clears the field so a new one can
        /// start. If Commit throws, the field is still set, so RollbackTransaction can be called
        /// afterwards.
        /// </summary>
        public void CommitTransaction()
        {
            if (this._Transaction == null)
            {
                throw new Exception("There is no Transaction open");
            }

            _Transaction.Commit();
            _Transaction.Dispose();
            _Transaction = null;
        }

        
        /// <summary>
        /// Rolls back and releases the pending transaction, then clears the field. With no pending
        /// transaction it throws rather than doing nothing.
        /// </summary>
        public void RollbackTransaction()
        {
            if (this._Transaction == null)
            {
                throw new Exception("There is no Transaction open");
            }

            _Transaction.Rollback();
            _Transaction.Dispose();
            _Transaction = null;

        }

        /// <summary>
        /// The pending transaction, or null when none is open. Callers building their own provider
        /// commands can attach it.
        /// </summary>
        public IDbTransaction InnerTransaction
        {
            get
            {
                return _Transaction;
            }
        }
        #endregion
        #region Helper Functions

        /// <summary>
        /// Reports whether a base table exists; views are not counted. A plain name is looked up
        /// among the current user's tables on Oracle, among tables of every schema in SYS.TABLES on
        /// SQL Server, and in sqlite_master on SQLite. A name with one dot is split into owner and
        /// table. On Oracle, names are compared exactly, so the stored upper-case form must be
        /// passed for unquoted names.
        /// </summary>
        public bool TableExists(string TableName)
        {
            //Build the SQL to return a list of tables depending on the connection
            DataTable D;
            string[] TableDef;
            // No dot means an unqualified name, looked up without any owner filter.
            if (TableName.IndexOf(".") < 0)
            {
                switch (TypeOfConnection)
                {
                    case ConnectionType.Oracle:
                        // COUNT yields exactly one row, so Rows[0][0] is present and holds the
                        // number of matches; any count above zero means the table exists.
                        D = ExecuteDataTable("SELECT COUNT(1) FROM USER_TABLES WHERE TABLE_NAME = ::COL0", new object[] { TableName });

                        //Get the number of rows
                        if (Convert.ToInt32(D.Rows[0][0]) > 0) return true;
                        else return false;

                    case ConnectionType.SqlServer:

                        //Sqlserver search for both views and tables is difficult and slow. Best to assume
                        //that SqlServer views will never be used and use Tables ONLY

                        D = ExecuteDataTable("SELECT COUNT(1) FROM SYS.TABLES WHERE NAME = ::COL0", new object[] { TableName });

                        //Get the number of rows
                        if (Convert.ToInt32(D.Rows[0][0]) > 0) return true;
                        else return false;

                    case ConnectionType.SqlLite:

                        D = ExecuteDataTable("SELECT COUNT(1) FROM sqlite_master WHERE name=::COL0 AND type='table'", new object[] { TableName });

                        //Get the number of rows
                        if (Convert.ToInt32(D.Rows[0][0]) > 0) return true;
                        else return false;

                    default:
                        return false;
                }
            }
            else
            {
                // Only a two-part OWNER.TABLE name is handled. A name with two or more dots falls
                // through to the final false without querying.
                TableDef = TableName.Split(new char[] { '.' });
                if (TableDef.Length == 2)
                {
                    switch (TypeOfConnection)
                    {
                        case ConnectionType.Oracle:
                            // ::COL0 is the table and ::COL1 the owner, so TableDef[1] is passed
                            // before TableDef[0]. For "GIS.ADDR", the query looks for table ADDR
                            // owned by GIS.
                            D = ExecuteDataTable("SELECT COUNT(1) FROM ALL_TABLES WHERE TABLE_NAME=::COL0 AND OWNER=::COL1", new object[] { TableDef[1], TableDef[0] });

                            //Get the number of rows
                            if (Convert.ToInt32(D.Rows[0][0]) > 0) return true;
                            else return false;

                        case ConnectionType.SqlServer:
                            // The schema is matched through SCHEMA_NAME of the table's schema_id,
                            // mirroring the owner test used for Oracle.
                            D = ExecuteDataTable("SELECT COUNT(1) FROM SYS.TABLES AS T WHERE T.NAME=::COL0 AND SCHEMA_NAME(T.schema_id)=::COL1", new object[] { TableDef[1], TableDef[0]});

                            //Get the number of rows
                            if (Convert.ToInt32(D.Rows[0][0]) > 0) return true;
                            else return false;

                        case ConnectionType.SqlLite:

                            D = ExecuteDataTable("SELECT COUNT(1) FROM sqlite_master WHERE name=::COL0 AND type='table'", new object[] { TableName });

                            //Get the number of rows
                            if (Convert.ToInt32(D.Rows[0][0]) > 0) return true;
                            else return false;

                    }
                }
            }

            //Default return
            return false;

        }

        /// <summary>
        /// Method to tell if a record or records are in a table given particular where clauses.
        /// </summary>
        /// <param name="TableName"></param>
        /// <param name="WhereClause"></param>
        /// <returns></returns>
        public bool RecordExists(string TableName, string WhereClause, object[] Parameters)
        {
            // WhereClause is appended after a space, so it must carry its own WHERE keyword, and
            // it may use ::COLn placeholders filled from Parameters. For example, ("ADDR", "WHERE
            // ID=::COL0", {5}) runs SELECT COUNT(*) FROM ADDR WHERE ID=@col0 on SQL Server. The
            // result is true when the count is above zero.
            object O;
            string sql = "";

            // A null or empty clause returns false without querying, so this method cannot be used
            // to ask whether a table has any rows at all.
            if (WhereClause == null || WhereClause == "") return false;

            //Build the SQL String
            sql = "SELECT COUNT(*) FROM " + TableName + " " + WhereClause;

            //Call the server
            O = ExecuteScalar(sql,Parameters);

            //Get the number of rows
            if (Convert.ToInt32(O) > 0) return true;
            else return false;

            
        }

        /// <summary>
        /// Looks an index up by name alone, not scoped to a table: in USER_INDEXES on Oracle, in
        /// SYS.INDEXES for the whole database on SQL Server, and among sqlite_master entries of
        /// type index on SQLite. Unknown connections report false.
        /// </summary>
        public bool IndexExists(string IndexName)
        {
            DataTable D;

            switch (TypeOfConnection)
            {
                case ConnectionType.Oracle:
                    D = ExecuteDataTable("SELECT COUNT(1) FROM USER_INDEXES WHERE INDEX_NAME=::COL0", new object[] { IndexName});

                    //Get the number of rows
                    if (Convert.ToInt32(D.Rows[0][0]) > 0) return true;
                    else return false;

                case ConnectionType.SqlServer:

                    D = ExecuteDataTable("SELECT COUNT(1) FROM SYS.INDEXES WHERE NAME=::COL0", new object[] { IndexName });

                    //Get the number of rows
                    if (Convert.ToInt32(D.Rows[0][0]) > 0) return true;
                    else return false;

                case ConnectionType.SqlLite:

                    D = ExecuteDataTable("SELECT COUNT(1) FROM sqlite_master WHERE name=::COL0 AND type='index'", new object[] { IndexName });

                    //Get the number of rows
                    if (Convert.ToInt32(D.Rows[0][0]) > 0) return true;
                    else return false;


                default:
                    return false;
            }

        }

        /// <summary>
        /// Checks for a primary-key constraint by name. On Oracle it searches USER_CONSTRAINTS for
        /// type P; on SQL Server it searches SYS.KEY_CONSTRAINTS within the caller's default
        /// schema. On SQLite the name is looked up as an index entry in sqlite_master. Unknown
        /// connections report false.
        /// </summary>
        public bool PrimaryKeyExists(string IndexName)
        {
            DataTable D;

            switch (TypeOfConnection)
            {
                case ConnectionType.Oracle:
                    D = ExecuteDataTable("SELECT COUNT(1) FROM USER_CONSTRAINTS WHERE CONSTRAINT_NAME = ::COL0 AND CONSTRAINT_TYPE = 'P'", new object[] { IndexName });

                    //Get the number of rows
                    if (Convert.ToInt32(D.Rows[0][0]) > 0) return true;
                    else return false;

                case ConnectionType.SqlServer:

                    D = ExecuteDataTable("SELECT COUNT(1) FROM SYS.KEY_CONSTRAINTS WHERE NAME = ::COL0 AND SCHEMA_NAME() = SCHEMA_NAME(schema_id) ", new object[] { IndexName });

                    //Get the number of rows
                    if (Convert.ToInt32(D.Rows[0][0]) > 0) return true;
                    else return false;

                case ConnectionType.SqlLite:

                    D = ExecuteDataTable("SELECT COUNT(1) FROM sqlite_master WHERE name=::COL0 AND type='index'", new object[] { IndexName });

                    //Get the number of rows
                    if (Convert.ToInt32(D.Rows[0][0]) > 0) return true;
                    else return false;

                default:
                    return false;
            }

        }

        /// <summary>
        /// On Oracle a real sequence is looked up in USER_SEQUENCES. SQL Server sequences are
        /// emulated by tables (see CreateSequence), so that branch asks TableExists. Every other
        /// connection type reports false.
        /// </summary>
        public bool SequenceExists(string SequenceName)
        {
            DataTable D;

            switch (TypeOfConnection)
            {
                case ConnectionType.Oracle:
                    D = ExecuteDataTable("SELECT COUNT(1) FROM USER_SEQUENCES WHERE SEQUENCE_NAME=::COL0", new object[] { SequenceName});

                    //Get the number of rows
                    if (Convert.ToInt32(D.Rows[0][0]) > 0) return true;
                    else return false;

                case ConnectionType.SqlServer:

                    //Sql server uses a table for sequences
                    //so swap to table exists method
                    return TableExists(SequenceName);

                default:
                    return false;
            }

        }

        /// <summary>
        /// Empties a table. SQLite has no TRUNCATE statement, so DELETE FROM is used there. The
        /// name is concatenated into the statement and nothing checks that the table exists, so a
        /// missing table surfaces as the provider's exception.
        /// </summary>
        public void TruncateTable(string TableName)
        {
            if (this.TypeOfConnection == ConnectionType.SqlLite)
            {
                this.ExecuteNonQuery("DELETE FROM " + TableName, null);
            }
            else
            {
                this.ExecuteNonQuery("TRUNCATE TABLE " + TableName, null);
            }
        }
        /// <summary>
        /// Throws TableDoesNotExistException when TableExists reports no base table, so views
        /// cannot be dropped through this method.
        /// </summary>
        public void DropTable(string TableName)
        {
            string sType="";

            if (!TableExists(TableName)) throw new TableDoesNotExistException();

            //Build the SQL depending on the connection
            if (this.TypeOfConnection == ConnectionType.Oracle)
            {
                // PURGE drops the table without keeping it in the Oracle recycle bin, so the name
                // and its space are released at once.
                sType = "DROP TABLE " + TableName + " PURGE";
            }
            else
            {
                sType = "DROP TABLE " + TableName;
            }
            this.ExecuteNonQuery(sType,null);

        }

        /// <summary>
        /// Drops the table and, on Oracle, the sequence that fed its identity column. The table's
        /// existence is checked here and again inside DropTable.
        /// </summary>
        public void DropTableWithIdentityColumn(string TableName, string IdentitySequenceName, string IdentityColumnName)
        {
            if (!TableExists(TableName)) throw new TableDoesNotExistException();

            DropTable(TableName);

            //In Oracle Need to also drop the Sequence
            if (this.TypeOfConnection == ConnectionType.Oracle)
            {
                if (string.IsNullOrEmpty(IdentitySequenceName))
                {
                    // The default sequence name follows the SEQ_<table>_<column> convention used
                    // by CreateTable and the identity inserts. For example, ("ADDR", null, "ID")
                    // gives SEQ_ADDR_ID. The sequence is dropped only if SequenceExists finds it.
                    IdentitySequenceName = "SEQ_" + TableName + "_" + IdentityColumnName;
                }
                //Drop the sequence if it exists
                if (SequenceExists(IdentitySequenceName))
                {
                    this.ExecuteNonQuery("DROP SEQUENCE " + IdentitySequenceName, null);
                }

            }

        }
        

        /// <summary>
        /// Throws IndexDoesNotExistException first, so an unknown name never reaches DROP INDEX. On
        /// SQL Server the lookup returns schema.table, giving for example DROP INDEX IX_A ON
        /// dbo.ADDR. Index names need only be unique per table, so when several tables share the
        /// name, ExecuteScalar takes the first match.
        /// </summary>
        public void DropIndex (string IndexName)
        {
            if (!IndexExists(IndexName)) throw new IndexDoesNotExistException();

            //Drop the index. SQL Server needs the index's table named, so it is looked up
            if (this.TypeOfConnection == ConnectionType.SqlServer)
                this.ExecuteNonQuery("DROP INDEX " + IndexName + " ON " + ExecuteScalar("SELECT OBJECT_SCHEMA_NAME(OBJECT_ID) + '.' + OBJECT_NAME(OBJECT_ID) FROM SYS.INDEXES WHERE NAME=::COL0", new object[] { IndexName }), null);
            else
                this.ExecuteNonQuery("DROP INDEX " + IndexName,null);
        }

      
        /// <summary>
        /// Drops a sequence made by CreateSequence: DROP SEQUENCE on Oracle, and DROP TABLE of the
        /// emulating table on SQL Server. On SQLite, SequenceExists is false, so the call throws
        /// SequenceDoesNotExistException.
        /// </summary>
        public void DropSequence(string SequenceName)
        {
            string sType = "";

            if (!SequenceExists(SequenceName)) throw new SequenceDoesNotExistException();

            //Build the SQL depending on the connection
            if (this.TypeOfConnection == ConnectionType.Oracle)
            {
                sType = "DROP SEQUENCE " + SequenceName;
            }
            else
            {
                sType = "DROP TABLE " + SequenceName;
            }
            this.ExecuteNonQuery(sType,null);

        }


        /// <summary>
        /// Creates a table with one CREATE TABLE statement shaped for the dialect, and throws
        /// TableAlreadyExistsException if TableExists already reports the table. Each column
        /// renders itself through DatabaseStructuredForm(this), so column syntax follows the same
        /// dialect. A null primaryKeys array omits the key clause. indexOrganised, dataTablespace
        /// and FullyFilled map to Oracle and SQL Server storage options. Unknown connections run
        /// nothing.
        /// </summary>
        public void CreateTable(string tableName, DataColumnDefinition[] dataColumns, string[] primaryKeys, string primaryKeyIndexName, string dataTablespace, bool indexOrganised, bool FullyFilled)
        {

          
            string sql="", sequenceClause="", columnsClause="", tablespaceClause="", primaryKeyClause="", indexOrganisedOracle="";

            if (TableExists(tableName)) throw new TableAlreadyExistsException();

            //Generate the primary key index name if it is null or empty. The index will be created for us
            if (string.IsNullOrEmpty(primaryKeyIndexName))
            {
                // The default key name is PK_ followed by the table name, so table ADDR gets
                // PK_ADDR. AddPrimaryKeyConstraint uses the same rule.
                primaryKeyIndexName = "PK_" + tableName;
            }

            //Loop through all the columns to construct the column clause
            foreach (DataColumnDefinition d in dataColumns)
            {
                if (!string.IsNullOrEmpty(columnsClause))
                {
                    columnsClause += ", ";
                }

                // Columns are joined in array order with ", " between them, so the table's column
                // order matches dataColumns.
                columnsClause += d.DatabaseStructuredForm(this);

                //oracle
                if (d.ColumnDataType == DataType.sqlIdentity)
                {
                    // Records the sequence for an identity column; only the Oracle branch uses it.
                    // If several identity columns exist, the last one's name wins.
                    sequenceClause = d.IdentityColumnSequenceName;
                    if (string.IsNullOrEmpty(sequenceClause))
                    {
                        // Uses the same SEQ_<table>_<column> default as the insert methods, so
                        // those inserts find the sequence created below.
                        sequenceClause = "SEQ_" + tableName + "_" + d.ColumnName;
                    }
                }

            }

            //Now check for Index organized tables
            switch (TypeOfConnection)
            {
                case ConnectionType.Oracle:

                    if (indexOrganised == true)
                    {
                        // Oracle requires an index-organised table to have a primary key, so this
                        // option works only together with primaryKeys.
                        indexOrganisedOracle = "ORGANIZATION INDEX ";
                    }

                    // An empty tablespace leaves the clause out, so the user's default tablespace
                    // applies. FullyFilled adds PCTFREE 0, which reserves no block space for later
                    // row growth.
                    if (!string.IsNullOrEmpty(dataTablespace))
                    {
                         tablespaceClause = "TABLESPACE " + dataTablespace;
                    }

                    //Write the primary key column name clause
                    if (primaryKeys != null)
                    {
                        // Example: keys {"ID", "PART"} with name PK_ADDR give ", CONSTRAINT
                        // PK_ADDR PRIMARY KEY (ID, PART)  ", which is appended inside the column
                        // parentheses.
                        primaryKeyClause = ", CONSTRAINT " + primaryKeyIndexName + " PRIMARY KEY (" + CommaAppend(primaryKeys) + ")  ";
                    }

                    //Write the Sql
                    sql = "CREATE TABLE " + tableName + " (" + columnsClause + primaryKeyClause + ") " + indexOrganisedOracle + tablespaceClause + (FullyFilled ? " PCTFREE 0" : "");
                    //We have a sql statement, now run it on the server
                    this.ExecuteNonQuery(sql, null);

                //Now we need to create the sequence
                    if (sequenceClause != "" )
                    {
                        //Only if they don't already exist
                        if (!SequenceExists(sequenceClause))
                        {
                            // The sequence is created after the table, and only if it does not
                            // already exist, so an existing sequence with that name is reused
                            // rather than raising an error.
                            ExecuteNonQuery("CREATE SEQUENCE " + sequenceClause,null);
                        }
                    }
                    break;
                case ConnectionType.SqlServer:
                    
                    string indexClause = "";
                    string fileGroupClause = "";
                    string clusterNonClusterClause = "";

                    if (indexOrganised == true)
                    {
                        // CLUSTERED is placed on the primary key clause, so without primaryKeys
                        // the indexOrganised flag has no effect on SQL Server.
                        clusterNonClusterClause = " CLUSTERED ";
                    }

                    if (!string.IsNullOrEmpty(dataTablespace))
                    {
                        // On SQL Server, dataTablespace names a filegroup. It is bracketed so that
                        // names with spaces still parse.
                        fileGroupClause = " ON [" + dataTablespace + "]";
                    }

                    //Write the primary key column name clause
                    if (primaryKeys != null)
                    {
                        indexClause = ", CONSTRAINT " + primaryKeyIndexName + " PRIMARY KEY " + clusterNonClusterClause + " (" + CommaAppend(primaryKeys) + ")  ";
                    }
                    //Write the Sql
                    sql = "CREATE TABLE " + tableName + " (" + columnsClause + indexClause + ") " + fileGroupClause;
                    //We have a sql statement, now run it on the server
                    this.ExecuteNonQuery(sql, null);

                    break;

                case ConnectionType.SqlLite:

                    string constraintClause = "";

                    //Write the primary key column name clause
                    if (primaryKeys != null)
                    {
                        // SQLite takes an unnamed table-level PRIMARY KEY, so primaryKeyIndexName
                        // is not used in this branch.
                        constraintClause = " , PRIMARY KEY (" + CommaAppend(primaryKeys) + ")  ";

                        //There is a constraint, however the grid needs to use RowID
                        //so create an Alias for rowid
                        //To get around the problem of auotincrement fields not being indexed we also 
                        //override the primary key constraint

                        foreach (DataColumnDefinition d in dataColumns)
                        {
                            if (d.ColumnDataType == DataType.sqlIdentity)
                            {
                                // The clause is cleared after it was built, so a single identity
                                // column anywhere in dataColumns removes the whole key clause,
                                // composite or not.
                                constraintClause = "";
                            }
                        }
                    }
                  
                    //Write the Sql
                    sql = "CREATE TABLE " + tableName + " (" + columnsClause + constraintClause + ") " ;
                    //We have a sql statement, now run it on the server
                    this.ExecuteNonQuery(sql, null);

                    break;

                default:
                    break;
            }

        }
        /// <summary>
        /// Delegates with FullyFilled false, so Oracle tables keep the default PCTFREE.
        /// </summary>
        public void CreateTable(string tableName, DataColumnDefinition[] dataColumns, string[] primaryKeys, string primaryKeyIndexName, string dataTablespace, bool indexOrganised)
        {
            //Not fully filled version
            this.CreateTable(tableName, dataColumns, primaryKeys, primaryKeyIndexName, dataTablespace, indexOrganised, false);
        }
        /// <summary>
        /// Creates a number generator that starts at inSeedNumber; -1 is taken to mean 1. An
        /// existing generator raises SequenceAlreadyExistsException. On SQLite and Unknown
        /// connections, SequenceExists is false and the switch creates nothing, so the call returns
        /// with no effect.
        /// </summary>
        public void CreateSequence(string inSequenceName, long inSeedNumber)
        {

            if (inSeedNumber == -1)
            {
                inSeedNumber = 1;
            }

            //Only create sequences if they do not exist
            if (SequenceExists(inSequenceName))
            {
                throw new SequenceAlreadyExistsException();
            }

            // On SQL Server the generator is a table whose IDENTITY column SeqID starts at the
            // seed and steps by 1. SeqVal gives inserts a column to fill, and NextSequenceValue
            // writes "a" into it.
            switch (TypeOfConnection)
            {
                //for Oracle a sequence is used
                case ConnectionType.Oracle:
                    // Example: ("SEQ_ADDR_ID", 100) gives CREATE SEQUENCE SEQ_ADDR_ID START WITH
                    // 100.
                    ExecuteNonQuery("CREATE SEQUENCE " + inSequenceName + " START WITH " + inSeedNumber.ToString(),null);
                    break;

                //For SqlServer a normal table is used with an IDENTITY column
                case ConnectionType.SqlServer:
                    //Create a Table with an Identity Column
                    ExecuteNonQuery("CREATE TABLE " + inSequenceName + " ( SeqID int identity(" + inSeedNumber.ToString () + ",1) primary key, SeqVal varchar(1) ) ",null);

                    break;
                default:
                    break;
            }

        }
        /// <summary>
        /// Creates a non-unique index over dataColumns in the given order.
        /// IndexAlreadyExistsException is thrown first if the name is already taken.
        /// indexTablespace names a tablespace on Oracle and a filegroup on SQL Server, and
        /// FullyFilled adds PCTFREE 0 on Oracle only.
        /// </summary>
        public void CreateIndex(string indexName, string tableName, string[] dataColumns, string indexTablespace, bool FullyFilled)
        {
            //Idempotent - We should not create this index if it already exists, throw if it does
            if (IndexExists(indexName)) throw new IndexAlreadyExistsException();
          
            //Depends on the type of server rowid will be different
            switch (this.TypeOfConnection)
            {
                case ConnectionType.Oracle:

                     if (!string.IsNullOrEmpty(indexTablespace))
                     {
                         // CommaAppend drops empty entries, so an empty string in dataColumns does
                         // not leave a stray comma in the column list.
                         this.ExecuteNonQuery("CREATE INDEX " + indexName + " ON " + tableName + " (" + CommaAppend(dataColumns) + ") TABLESPACE " + indexTablespace + (FullyFilled ? " PCTFREE 0 " : ""), null);
                     }
                     else
                     {
                         this.ExecuteNonQuery("CREATE INDEX " + indexName + " ON " + tableName + " (" + CommaAppend(dataColumns) + ") " + (FullyFilled ? " PCTFREE 0 " : ""), null);
                     } 

                    break;
                case ConnectionType.SqlServer:

                     //This will only be called to build indexes in staging databases
                      if (!string.IsNullOrEmpty(indexTablespace))
                     {
                        this.ExecuteNonQuery("CREATE INDEX " + indexName + " ON " + tableName + " (" +CommaAppend(dataColumns) + ") ON [" + indexTablespace + "]", null);
                     }
                     else
                     {
                        this.ExecuteNonQuery("CREATE INDEX " + indexName + " ON " + tableName + " (" + CommaAppend(dataColumns) + ") " , null);
                     } 
                    break;

                  case ConnectionType.SqlLite:

                     //This will only be called to build indexes in staging databases
                      if (!string.IsNullOrEmpty(indexTablespace))
                     {
                        // SQLite has no tablespaces, so both branches issue the same statement and
                        // indexTablespace is ignored.
                        this.ExecuteNonQuery("CREATE INDEX " + indexName + " ON " + tableName + " (" +CommaAppend(dataColumns) + ")" , null);
                     }
                     else
                     {
                        this.ExecuteNonQuery("CREATE INDEX " + indexName + " ON " + tableName + " (" + CommaAppend(dataColumns) + ") " , null);
                     } 
                    break;

                default:
                    break;
            }

        }

        /// <summary>
        /// Adds a primary key to an existing table on Oracle or SQL Server; other connection types
        /// do nothing after the checks. The table must exist, and the key name, defaulted as in
        /// CreateTable, must not already exist; otherwise the matching exception is thrown.
        /// </summary>
        public void AddPrimaryKeyConstraint(string tableName, string[] primaryKeys, string primaryKeyIndexName)
        {
            string sql = "", primaryKeyClause = "";
          
            if (!TableExists(tableName)) throw new TableDoesNotExistException();

            //Generate the primary key index name if it is null or empty. The index will be created for us
            if (string.IsNullOrEmpty(primaryKeyIndexName))
            {
                primaryKeyIndexName = "PK_" + tableName;
            }

            // The existence check runs after the name is defaulted, so a call with no name is
            // tested against PK_<table>.
            if (PrimaryKeyExists(primaryKeyIndexName)) throw new PrimaryKeyAlreadyExistsException();

            //Now we dont need to check for Index organised tables as this has already been done
            switch (TypeOfConnection)
            {
                case ConnectionType.Oracle:

                    //Write the primary key column name clause
                    if (primaryKeys != null)
                    {
                        primaryKeyClause = " CONSTRAINT " + primaryKeyIndexName + " PRIMARY KEY (" + CommaAppend(primaryKeys) + ")  ";
                    }

                    //Write the Sql
                    sql = "ALTER TABLE " + tableName + " ADD " + primaryKeyClause + " ";
                     //We have a sql statement, now run it on the server
                    this.ExecuteNonQuery(sql,null);
                    break;

                case ConnectionType.SqlServer:

                    string indexClause = "";
                    // Stays empty in this method, so the constraint gets the server's default
                    // clustering.
                    string clusterNonClusterClause = "";
      
                   //Write the primary key column name clause
                    if (primaryKeys != null)
                    {
                        indexClause = " CONSTRAINT " + primaryKeyIndexName + " PRIMARY KEY " + clusterNonClusterClause + " (" + CommaAppend(primaryKeys) + ")  ";
                    }
                    //Write the Sql
                    sql = "ALTER TABLE " + tableName  + " ADD " +  indexClause + " ";
                     //We have a sql statement, now run it on the server
                    this.ExecuteNonQuery(sql,null);

                    break;

                default:
                    break;
            }
        }

        //A function to create an index
        public void CreateIndex(string indexName, string tableName, string[] dataColumns, string indexTablespace)
        {
            // Delegates with FullyFilled false, so Oracle indexes keep the default PCTFREE.
            this.CreateIndex(indexName, tableName, dataColumns, indexTablespace, false);
        }
        
        //A function to return the tablespaces that are available to the current user (Oracle) or all the table spaces in the database (SqlServer)
        public string[] ListTableSpaces()
        {

            // Lists storage locations for the tablespace options of CreateTable and CreateIndex.
            // It returns the Oracle tablespaces visible to the user, the SQL Server filegroups, or
            // a single placeholder entry "NONE" for SQLite. Unknown connections give an empty
            // array.
            List<string> Tablespaces = new List<string>();

            switch (TypeOfConnection)
            {
                case ConnectionType.Oracle:
                    using (IDataReader D = ExecuteDataReader("SELECT DISTINCT TABLESPACE_NAME FROM USER_TABLESPACES ORDER BY TABLESPACE_NAME", null))
                    {
                        while (D.Read())
                        {
                            Tablespaces.Add(Convert.ToString(D.GetValue(0)));
                        }
                    }
                    break;
                 case ConnectionType.SqlServer:
                      using (IDataReader D = ExecuteDataReader("SELECT GROUPNAME FROM SYSFILEGROUPS ORDER BY  GROUPNAME ASC ", null))
                    {
                        while (D.Read())
                        {
                            Tablespaces.Add(Convert.ToString(D.GetValue(0)));
                        }
                    }
                      break;
                  case ConnectionType.SqlLite:

                      Tablespaces.Add("NONE");
                      break;
            }

            return Tablespaces.ToArray();

        }
        //A function to return the tables that are available to the current user
        public string[] ListAllTablesUserHasAccessTo()
        {

            // Oracle and SQL Server entries are qualified as OWNER.TABLE or SCHEMA.TABLE, the
            // two-part form that TableExists and the other lookups accept. SQLite names are
            // unqualified. Unknown connections give an empty array.
            List<string> Tables = new List<string>();

             switch (TypeOfConnection)
            {
                case ConnectionType.Oracle:
                    using (IDataReader D = ExecuteDataReader("SELECT OWNER, TABLE_NAME FROM ALL_TABLES ORDER BY OWNER, TABLE_NAME", null))
                    {
                        while (D.Read())
                        {
                            Tables.Add(Convert.ToString(D.GetValue(0)) + "." + Convert.ToString(D.GetValue(1)));
                        }
                    }
                    break;
            case ConnectionType.SqlServer:
                 using (IDataReader D = ExecuteDataReader("SELECT SCHEMA_NAME(SCHEMA_ID), NAME from sys.tables ORDER BY SCHEMA_NAME(schema_id), name", null))
                    {
                        while (D.Read())
                        {
                            Tables.Add(Convert.ToString(D.GetValue(0)) + "." + Convert.ToString(D.GetValue(1)));
                        }
                    }
                    break;
                 case ConnectionType.SqlLite:
                 using (IDataReader D = ExecuteDataReader("SELECT  NAME FROM sqlite_master WHERE type='table'", null))
                    {
                        while (D.Read())
                        {
                            Tables.Add(Convert.ToString(Convert.ToString(D.GetValue(0))));
                        }
                    }
                    break;
            }

            return Tables.ToArray();

        }

        //A function to return the views that are available to the current user
        public string[] ListAllViewsUserHasAccessTo()
        {

            // Uses the same OWNER.VIEW form as the table list. SQLite is not handled, so the
            // result is empty there.
            List<string> Tables = new List<string>();

             switch (TypeOfConnection)
            {
                case ConnectionType.Oracle:
                    using (IDataReader D = ExecuteDataReader("SELECT OWNER, VIEW_NAME FROM ALL_VIEWS ORDER BY OWNER, VIEW_NAME", null))
                    {
                        while (D.Read())
                        {
                            Tables.Add(Convert.ToString(D.GetValue(0)) + "." + Convert.ToString(D.GetValue(1)));
                        }
                    }
                    break;

            case ConnectionType.SqlServer:
                 using (IDataReader D = ExecuteDataReader("SELECT SCHEMA_NAME(SCHEMA_ID), NAME from sys.views ORDER BY SCHEMA_NAME(schema_id), name", null))
                    {
                        while (D.Read())
                        {
                            Tables.Add(Convert.ToString(D.GetValue(0)) + "." + Convert.ToString(D.GetValue(1)));
                        }
                    }
                    break;

            }

            return Tables.ToArray();

        }


        //A function to return the tables that are available to the current user
        public string[] ListTables()
        {

            // Unlike ListAllTablesUserHasAccessTo, names are unqualified and limited to the
            // current user's tables on Oracle and to the caller's default schema on SQL Server.
            List<string> Tables = new List<string>();

             switch (TypeOfConnection)
            {
                case ConnectionType.Oracle:
                    using (IDataReader D = ExecuteDataReader("SELECT TABLE_NAME FROM USER_TABLES ORDER BY TABLE_NAME", null))
                    {
                        while (D.Read())
                        {
                            Tables.Add(Convert.ToString(D.GetValue(0)));
                        }
                    }
                    break;
            case ConnectionType.SqlServer:

                 using (IDataReader D = ExecuteDataReader("SELECT NAME FROM SYS.TABLES WHERE SCHEMA_NAME()=SCHEMA_NAME(schema_id) ORDER BY NAME",null))
                    {
                        while (D.Read())
                        {
                            Tables.Add(Convert.ToString(D.GetValue(0)));
                        }
                    }
                    break;
                  case ConnectionType.SqlLite:
                 using (IDataReader D = ExecuteDataReader("SELECT  NAME FROM sqlite_master WHERE type='table'", null))
                    {
                        while (D.Read())
                        {
                            Tables.Add(Convert.ToString(Convert.ToString(D.GetValue(0))));
                        }
                    }
                    break;
            }

            return Tables.ToArray();

        }

        //A function to return the views that are available to the current user
        public string[] ListViews()
        {

            // Returns unqualified views of the current user or default schema. SQLite and Unknown
            // connections give an empty array.
            List<string> Tables = new List<string>();

             switch (TypeOfConnection)
            {
                 case ConnectionType.Oracle:
                    using (IDataReader D = ExecuteDataReader("SELECT VIEW_NAME FROM USER_VIEWS ORDER BY VIEW_NAME", null))
                    {
                        while (D.Read())
                        {
                            Tables.Add(Convert.ToString(D.GetValue(0)));
                        }
                    }
                    break;

            case ConnectionType.SqlServer:
                 using (IDataReader D = ExecuteDataReader("SELECT NAME FROM SYS.VIEWS WHERE SCHEMA_NAME()=SCHEMA_NAME(schema_id) ORDER BY NAME", null))
                    {
                        while (D.Read())
                        {
                            Tables.Add(Convert.ToString(D.GetValue(0)));
                        }
                    }
                    break;
            }

            return Tables.ToArray();

        }

        //A function to return the tables for the current user that are LIKE a given string
        public string[] ListTablesLike (string LikeThis)
        {

             // LikeThis is bound as a parameter to LIKE, so it must carry its own % and _
             // wildcards; SubstituteWildcards can convert * and ? first. SQLite and Unknown
             // connections return an empty array.
             List<string> Tables = new List<string>();
             string sql="";
            switch (TypeOfConnection)
            {
                 case ConnectionType.Oracle:
                     sql = "SELECT TABLE_NAME FROM USER_TABLES WHERE TABLE_NAME LIKE ::COL0 ORDER BY TABLE_NAME";
                    using (IDataReader D = ExecuteDataReader(sql, new object[] { LikeThis }))
                    {
                        while (D.Read())
                        {
                            Tables.Add(Convert.ToString(D.GetValue(0)));
                        }
                    }
                    break;

            case ConnectionType.SqlServer:
                    sql = "SELECT NAME FROM SYS.TABLES WHERE SCHEMA_NAME() = SCHEMA_NAME(SCHEMA_ID) AND NAME LIKE ::COL0 ORDER BY NAME";
                 using (IDataReader D = ExecuteDataReader(sql, new object[] { LikeThis }))
                    {
                        while (D.Read())
                        {
                            Tables.Add(Convert.ToString(D.GetValue(0)));
                        }
                    }
                    break;
            }
            return Tables.ToArray();
       }

        /// <summary>
        /// Reports the internal type of one column by selecting it from at most one row and reading
        /// the result's schema table. Only Oracle and SQL Server are handled. For other
        /// connections, or for a provider type not listed below, the result is null. The statement
        /// runs inside the pending transaction.
        /// </summary>
        public DataType? TableColumnType (string TableName, string ColumnName)
        {

            DataType? s = null;
            //Note if the column is null we cannot get the type from the schema table
            //so the value must be allowed to be left blank an not returned to the calling function here


            switch (TypeOfConnection)
            {
                case ConnectionType.Oracle:

                    // ColumnName and TableName are concatenated into the query, so any expression
                    // valid in a select list, and any qualified name valid in the FROM clause, is
                    // accepted.
                    using (var O = new OracleCommand("SELECT " + ColumnName + " FROM " + TableName + " WHERE rownum=1", _Connection as OracleConnection, (OracleTransaction)this._Transaction))
                    {
                        using (OracleDataReader OR = O.ExecuteReader())
                        {
                            // The schema table has one row per selected column, so Rows[0]
                            // describes ColumnName, and its ProviderSpecificDataType entry names
                            // the provider's own type class.
                            DataTable D = OR.GetSchemaTable();

                            // Here Oracle NUMBER maps to sqlDecimal whatever its precision, unlike
                            // ExtractTableSchema, which uses precision and scale to choose sqlInt
                            // or sqlFloat.
                            switch (D.Rows[0]["ProviderSpecificDataType"].ToString())
                            {
                                case "System.Data.OracleClient.OracleNumber":
                                    s = DataType.sqlDecimal;
                                    break;
                                case "System.Data.OracleClient.OracleDateTime":
                                    s = DataType.sqlDate;
                                    break;
                                case "System.Data.OracleClient.OracleString":
                                    s = DataType.sqlVarchar;
                                    break;
                                case "System.Data.OracleClient.OracleLob":
                                    s = DataType.sqlBlob;
                                    break;
                          }
                        }
                    }

                    break;
            case ConnectionType.SqlServer:

                    using (var O = new SqlCommand("SELECT TOP (1) " + ColumnName + " FROM " + TableName, _Connection as SqlConnection, (SqlTransaction)this._Transaction))
                    {
                        using (SqlDataReader OR = O.ExecuteReader())
                        {
                            DataTable D = OR.GetSchemaTable();

                            // SqlBinary maps to sqlBlob. Types such as SqlBoolean or SqlInt64
                            // match no case and leave the result null.
                            switch (D.Rows[0]["ProviderSpecificDataType"].ToString())
                            {
                                case "System.Data.SqlTypes.SqlBinary":
                                    s = DataType.sqlBlob;
                                    break;
                                case "System.Data.SqlTypes.SqlDateTime":
                                    s = DataType.sqlDate;
                                    break;
                                case "System.Data.SqlTypes.SqlDecimal":
                                    s = DataType.sqlDecimal;
                                    break;
                                case "System.Data.SqlTypes.SqlDouble":
                                    s = DataType.sqlFloat;
                                    break;
                                case "System.Data.SqlTypes.SqlInt32":
                                    s = DataType.sqlInt;
                                    break;
                                case "System.Data.SqlTypes.SqlString":
                                    s = DataType.sqlVarchar;
                                    break;

                            }
                        }
                    }
                    break;

            }

            return s;
        }

        /// <summary>
        /// Get the schema of a table, using either the database specific function to return a schema table
        /// or written functions for this to work. Please note that the database specific table does not work for
        /// ODP.Net (Current version) and so uses a home written function to extract the information required
        /// </summary>
        /// <param name="TableName">The name of the table</param>
        /// <returns>A table schema object that holds all the information required to create the table on any database</returns>
        public TableSchema ExtractTableSchema (string TableName)
        {

            // Builds a TableSchema for Oracle or SQL Server from the catalog queries below: first
            // the primary key name and columns, then the columns, then the secondary indexes. For
            // those two dialects the result is null when GetTableColumns returns null. Other
            // connection types skip the switch, so their result carries only the name, an empty
            // key name and null key columns.
            TableSchema tschema = new TableSchema();

            DataTable d = null;

            List <IndexDefinition> indexes = new List<IndexDefinition>();

            if (TableName.IndexOf(".") < 0)
            {
                //Set the table name for the schema
                tschema.TableName = TableName;
            }
            else
            {
                string[] tableDef = TableName.Split(new char[] { '.' });
                // A dotted name is queried in full, but only the table part is stored: for
                // "GIS.ADDR" the schema's TableName is ADDR and the owner is not kept.
                tschema.TableName = tableDef[1];
            }


            //Get the data column definitions
            List<DataColumnDefinition> dataColumns = new List<DataColumnDefinition>();
            
            DataColumnDefinition c;

            //Get the name of the primary key
            tschema.PrimaryKeyName = this.GetPrimaryKeyName(TableName);

            //Get the primary key columns
            tschema.PrimaryKeyColumns = GetPrimaryKeyColumns(TableName);

            switch (TypeOfConnection)
            {
                case ConnectionType.Oracle:

                    d = GetTableColumns(TableName);

                    // GetTableColumns returns null for a name with more than one dot, which no
                    // catalog query handles.
                    if (d == null) return null;

                    // Each catalog row becomes a DataColumnDefinition, with NULL precision, scale
                    // or length passed as -1. For example, NUMBER with precision 10 and scale 0
                    // becomes sqlInt, while a NUMBER with neither (-1, -1) becomes sqlDecimal. Any
                    // type that TranslateOracleDataType does not know throws and aborts the whole
                    // extraction. Rows arrive ordered by name, so columns are listed
                    // alphabetically rather than in table order.
                    foreach (DataRow r in d.Rows)
                    {
                        //Transform the column information to the internal data types
                        c = new DataColumnDefinition(r["NULLABLE"].ToString() == "Y" ? true : false, r["COLUMN_NAME"].ToString(), this.TranslateOracleDataType(r["DATA_TYPE"].ToString(), (r["DATA_PRECISION"] == System.DBNull.Value ? -1 : Convert.ToInt32(r["DATA_PRECISION"])), (r["DATA_SCALE"] == System.DBNull.Value ? -1 : Convert.ToInt32(r["DATA_SCALE"]))), (r["DATA_LENGTH"] == System.DBNull.Value ? -1 : Convert.ToInt32(r["DATA_LENGTH"])), (r["DATA_PRECISION"] == System.DBNull.Value ? -1 : Convert.ToInt32(r["DATA_PRECISION"])), (r["DATA_SCALE"] == System.DBNull.Value ? -1 : Convert.ToInt32(r["DATA_SCALE"])), "");
                        dataColumns.Add(c);
                    }
                    tschema.DataColumns = dataColumns.ToArray();

                    //Repeat the exercise for the indexes
                    d = GetTableIndexes(TableName);

                    indexes = new List<IndexDefinition>();
                    IndexDefinition index;
                    List<string> indexColumns;

                    // Each index other than the primary key's own index is recorded with its
                    // columns in position order. The key's index is left out because
                    // PrimaryKeyName and PrimaryKeyColumns already describe it.
                    foreach (DataRow r in d.Rows)
                    {
                        if (r["INDEX_NAME"].ToString() != tschema.PrimaryKeyName)
                        {
                            index = new IndexDefinition();
                            index.IndexName = r["INDEX_NAME"].ToString();
                            indexColumns = new List<string>();

                            foreach (DataRow n in GetIndexColumns(TableName, index.IndexName).Rows)
                            {

                                indexColumns.Add(n["COLUMN_NAME"].ToString());
                            }
                            index.IndexColumns = indexColumns.ToArray();
                            indexes.Add(index);
                        }
                        // Indexes is reassigned after each row, so the final array holds every
                        // non-key index. When the query returns no rows, the property is not
                        // assigned here.
                        tschema.Indexes = indexes.ToArray();
                    }
                    break;

                case ConnectionType.SqlServer:
                {
                    d = GetTableColumns(TableName);

                    if (d == null) return null;

                    // SQL Server rows carry IS_NULLABLE as a bit, the type name joined in as
                    // THETYPENAME, and MAX_LENGTH in bytes. NULL numeric fields are again passed
                    // as -1.
                    foreach (DataRow r in d.Rows)
                    {
                        //Transform the column information to the internal data types
                        c = new DataColumnDefinition(Convert.ToBoolean(r["IS_NULLABLE"]), r["NAME"].ToString(), this.TranslateSqlServerDataType(r["THETYPENAME"].ToString(), (r.IsNull("PRECISION") ? -1 : Convert.ToInt32(r["PRECISION"])), (r.IsNull("SCALE") ? -1 : Convert.ToInt32(r["SCALE"]))), (r.IsNull("MAX_LENGTH") ? -1 : Convert.ToInt32(r["MAX_LENGTH"])), (r.IsNull("PRECISION") ? -1 : Convert.ToInt32(r["PRECISION"])), (r.IsNull("SCALE") ? -1 : Convert.ToInt32(r["SCALE"])), "");
                        dataColumns.Add(c);
                    }
                    tschema.DataColumns = dataColumns.ToArray();

                    //Repeat the exercise for the indexes
                    d = GetTableIndexes(TableName);

                    indexes = new List<IndexDefinition>();

                    foreach (DataRow r in d.Rows)
                    {
                        if (r["NAME"].ToString() != tschema.PrimaryKeyName)
                        {
                            index = new IndexDefinition();
                            index.IndexName = r["NAME"].ToString();
                            indexColumns = new List<string>();

                            // GetIndexColumns lists SYS.ALL_COLUMNS fields first, so NAME here is
                            // the column name, in key order.
                            foreach (DataRow n in GetIndexColumns(TableName, index.IndexName).Rows)
                            {

                                indexColumns.Add(n["NAME"].ToString());
                            }
                            index.IndexColumns = indexColumns.ToArray();
                            indexes.Add(index);
                        }
                        tschema.Indexes = indexes.ToArray();
                    }
                    break;
                }
            }

            return tschema;

        }

        /// <summary>
        /// Returns the name of the table's primary-key constraint. It returns an empty string when
        /// there is none or when the connection is not Oracle or SQL Server. An unqualified SQL
        /// Server name is looked up in the caller's default schema, and if several rows match, the
        /// first is used.
        /// </summary>
        private string GetPrimaryKeyName (string inTableName)
        {
            //Build the SQL to return the primary key name depending on the connection

            DataTable D;
            string[] TableDef = null;

            if (inTableName.IndexOf(".") < 0)
            {
                switch (TypeOfConnection)
                {
                    case ConnectionType.Oracle:
                        D = ExecuteDataTable("SELECT CONSTRAINT_NAME FROM USER_CONSTRAINTS WHERE TABLE_NAME = ::COL0 AND CONSTRAINT_TYPE = 'P'", new object[] { inTableName });

                        //Get the number of rows
                        if (D.Rows.Count == 0) return "";
                        else return D.Rows[0][0].ToString();

                    case ConnectionType.SqlServer:

                        D = ExecuteDataTable("SELECT C.NAME FROM SYS.KEY_CONSTRAINTS AS C, SYS.TABLES AS T WHERE  C.PARENT_OBJECT_ID = T.OBJECT_ID AND T.NAME = ::COL0 AND C.TYPE='PK' AND SCHEMA_NAME() = SCHEMA_NAME(C.schema_id) ", new object[] { inTableName });

                        //Get the number of rows
                        if (D.Rows.Count == 0) return "";
                        else return D.Rows[0][0].ToString();


                    default:
                        return "";
                }
            }
            else
            {
                TableDef = inTableName.Split(new char[] { '.' });
                if (TableDef.Length == 2)
                {
                    switch (TypeOfConnection)
                    {
                        case ConnectionType.Oracle:
                            // Owner-qualified lookups use ALL_CONSTRAINTS, which covers other
                            // users' tables that the current user can see.
                            D = ExecuteDataTable("SELECT CONSTRAINT_NAME FROM ALL_CONSTRAINTS WHERE TABLE_NAME=::COL0 AND OWNER=::COL1 AND CONSTRAINT_TYPE = 'P'", new object[] { TableDef[1], TableDef[0] });

                            //Get the number of rows
                            if (D.Rows.Count == 0) return "";
                            else return D.Rows[0][0].ToString();

                        case ConnectionType.SqlServer:
                            D = ExecuteDataTable("SELECT C.NAME FROM SYS.KEY_CONSTRAINTS AS C, SYS.TABLES AS T WHERE C.PARENT_OBJECT_ID = T.OBJECT_ID AND T.NAME=::COL0 AND SCHEMA_NAME(T.schema_id)=::COL1 AND C.TYPE='PK' ", new object[] { TableDef[1], TableDef[0] });

                            //Get the number of rows
                            if (D.Rows.Count == 0) return "";
                            else return D.Rows[0][0].ToString();

                    }
                }
            }

            //Default return
            return "";

        }

        /// <summary>
        /// Returns the key columns in key order: POSITION on Oracle, KEY_ORDINAL on SQL Server. A
        /// table without a key gives an empty array. SQLite, Unknown connections and names with
        /// more than one dot give null, because no query runs.
        /// </summary>
        private string[] GetPrimaryKeyColumns(string inTableName)
        {
            string[] returnValue = null;

            //Build the SQL to return the primary key columns depending on the connection
            DataTable d = null;
            string[] TableDef = null;

            if (inTableName.IndexOf(".") < 0)
            {
                switch (TypeOfConnection)
                {
                    case ConnectionType.Oracle:
                        d = ExecuteDataTable("SELECT COLUMN_NAME  FROM ALL_CONS_COLUMNS A JOIN ALL_CONSTRAINTS C  ON A.CONSTRAINT_NAME = C.CONSTRAINT_NAME WHERE C.TABLE_NAME = ::COL0 AND C.CONSTRAINT_TYPE = 'P' ORDER BY POSITION", new object[] { inTableName });
                        break;
                    case ConnectionType.SqlServer:
                        d = ExecuteDataTable("SELECT A.NAME FROM SYS.INDEX_COLUMNS AS C, SYS.TABLES AS T, SYS.INDEXES AS I, SYS.ALL_COLUMNS AS A WHERE A.COLUMN_ID=C.COLUMN_ID AND I.INDEX_ID=C.INDEX_ID AND I.OBJECT_ID = T.OBJECT_ID AND I.OBJECT_ID = A.OBJECT_ID AND I.OBJECT_ID = C.OBJECT_ID AND T.NAME=::COL0 AND SCHEMA_NAME()=SCHEMA_NAME(T.schema_id) AND I.IS_PRIMARY_KEY = 1 ORDER BY C.KEY_ORDINAL", new object[] { inTableName });
                        break;
                }
            }
            else
            {
                TableDef = inTableName.Split(new char[] { '.' });
                if (TableDef.Length == 2)
                {
                    switch (TypeOfConnection)
                    {
                        case ConnectionType.Oracle:
                            d = ExecuteDataTable("SELECT COLUMN_NAME  FROM ALL_CONS_COLUMNS A JOIN ALL_CONSTRAINTS C  ON A.CONSTRAINT_NAME = C.CONSTRAINT_NAME WHERE C.TABLE_NAME = ::COL0 AND C.CONSTRAINT_TYPE = 'P' ORDER BY POSITION", new object[] { TableDef[1] });
                            break;
                        case ConnectionType.SqlServer:
                            d = ExecuteDataTable("SELECT A.NAME FROM SYS.INDEX_COLUMNS AS C, SYS.TABLES AS T, SYS.INDEXES AS I, SYS.ALL_COLUMNS AS A WHERE A.COLUMN_ID=C.COLUMN_ID AND I.INDEX_ID=C.INDEX_ID AND I.OBJECT_ID = T.OBJECT_ID AND I.OBJECT_ID = A.OBJECT_ID AND I.OBJECT_ID = C.OBJECT_ID AND T.NAME=::COL0 AND SCHEMA_NAME(T.schema_id)=::COL1 AND I.IS_PRIMARY_KEY = 1 ORDER BY C.KEY_ORDINAL", new object[] { TableDef[1], TableDef[0] });
                            break;
                    }
                }
            }

            if (d != null)
            {
                // The first field of each row is the column name, and the array keeps the query's
                // key order.
                returnValue = new string[d.Rows.Count];
                for (int i = 0; i < d.Rows.Count; ++i)
                {
                    returnValue[i] = d.Rows[i][0].ToString();
                }
            }

            return returnValue;
        }

        /// <summary>
        /// Gets the table columns as a datatable
        /// </summary>
        /// <param name="inTableName"></param>
        /// <returns></returns>
        private DataTable GetTableColumns (string inTableName)
        {

             //Build the SQL to return the columns depending on the connection
            DataTable D=null;
            string[] TableDef;
            if (inTableName.IndexOf(".") < 0)
            {
                switch (TypeOfConnection)
                {
                    case ConnectionType.Oracle:
                        // Rows are ordered by column name, not by column position, and SELECT *
                        // hands callers every catalog field.
                        D = ExecuteDataTable("SELECT * FROM USER_TAB_COLUMNS WHERE TABLE_NAME=::COL0 ORDER BY COLUMN_NAME", new object[] { inTableName });
                        break;
                    case ConnectionType.SqlServer:
                        // SYS.TYPES is joined on USER_TYPE_ID, so each column appears once with its
                        // own type, even where other types (such as sysname) share its system type id.
                        D = ExecuteDataTable("SELECT C.*, F.NAME as THETYPENAME FROM SYS.ALL_COLUMNS AS C, SYS.TABLES AS T, SYS.TYPES AS F WHERE C.OBJECT_ID = T.OBJECT_ID AND T.NAME=::COL0 AND SCHEMA_NAME()=SCHEMA_NAME(T.schema_id) AND F.USER_TYPE_ID=C.USER_TYPE_ID ORDER BY C.NAME", new object[] { inTableName });
                        break;
                    case ConnectionType.SqlLite:

                        D = ExecuteDataTable("SELECT * FROM sqlite_master WHERE type='column' AND TBL_NAME=::COL0 ORDER BY NAME", new object[] { inTableName });
                        break;
                 }
            }
            else
            {
                TableDef = inTableName.Split(new char[] { '.' });
                if (TableDef.Length == 2)
                {
                    switch (TypeOfConnection)
                    {
                        case ConnectionType.Oracle:
                            D = ExecuteDataTable("SELECT * FROM ALL_TAB_COLUMNS WHERE TABLE_NAME=::COL0 AND OWNER=::COL1 ORDER BY COLUMN_NAME", new object[] { TableDef[1], TableDef[0] });
                            break;
                        case ConnectionType.SqlServer:
                            D = ExecuteDataTable("SELECT  C.*, F.NAME as THETYPENAME FROM SYS.ALL_COLUMNS AS C, SYS.TABLES AS T, SYS.TYPES AS F WHERE C.OBJECT_ID = T.OBJECT_ID AND T.NAME=::COL0 AND SCHEMA_NAME(T.schema_id)=::COL1 AND F.USER_TYPE_ID=C.USER_TYPE_ID ORDER BY C.NAME", new object[] { TableDef[1], TableDef[0] });
                            break;
                        case ConnectionType.SqlLite:
                            D = ExecuteDataTable("SELECT * FROM sqlite_master WHERE type='column' AND TBL_NAME=::COL0 ORDER BY NAME", new object[] { TableDef[1] });
                            break;

                    }
                }
            }

             return D;
        }
        /// <summary>
        /// Gets the index columns as a datatable
        /// </summary>
        /// <param name="inTableName"></param>
        /// <returns></returns>
        private DataTable GetIndexColumns (string inTableName, string inIndexName)
        {

             //Build the SQL to return the index columns depending on the connection
            DataTable D=null;
            string[] TableDef;
            // Oracle rows are ordered by COLUMN_POSITION and SQL Server rows by KEY_ORDINAL, so
            // columns come back in index key order. SQLite and Unknown connections give null.
            if (inTableName.IndexOf(".") < 0)
            {
                switch (TypeOfConnection)
                {
                    case ConnectionType.Oracle:
                        D = ExecuteDataTable("SELECT * FROM USER_IND_COLUMNS WHERE TABLE_NAME=::COL0 AND INDEX_NAME=::COL1 ORDER BY COLUMN_POSITION", new object[] { inTableName, inIndexName });
                        break;
                    case ConnectionType.SqlServer:
                        // A.* comes before C.*, so fields from SYS.ALL_COLUMNS keep their plain
                        // names in the DataTable, and A's NAME is the field that
                        // ExtractTableSchema reads.
                        D = ExecuteDataTable("SELECT A.*, C.* FROM SYS.INDEX_COLUMNS AS C, SYS.TABLES AS T, SYS.INDEXES AS I, SYS.ALL_COLUMNS AS A WHERE A.COLUMN_ID=C.COLUMN_ID AND I.INDEX_ID=C.INDEX_ID AND I.OBJECT_ID = T.OBJECT_ID AND I.OBJECT_ID = A.OBJECT_ID AND I.OBJECT_ID = C.OBJECT_ID AND T.NAME=::COL0 AND SCHEMA_NAME()=SCHEMA_NAME(T.schema_id) AND I.NAME=::COL1 ORDER BY C.KEY_ORDINAL", new object[] { inTableName, inIndexName });
                        break;
                 }
            }
            else
            {
                TableDef = inTableName.Split(new char[] { '.' });
                if (TableDef.Length == 2)
                {
                    switch (TypeOfConnection)
                    {
                        case ConnectionType.Oracle:
                            D = ExecuteDataTable("SELECT * FROM ALL_IND_COLUMNS WHERE TABLE_NAME=::COL0 AND TABLE_OWNER=::COL1 AND INDEX_NAME=::COL2 ORDER BY COLUMN_POSITION", new object[] { TableDef[1], TableDef[0], inIndexName });
                            break;
                        case ConnectionType.SqlServer:
                            D = ExecuteDataTable("SELECT A.*, C.* FROM SYS.INDEX_COLUMNS AS C, SYS.TABLES AS T, SYS.INDEXES AS I, SYS.ALL_COLUMNS AS A WHERE A.COLUMN_ID=C.COLUMN_ID AND I.INDEX_ID=C.INDEX_ID AND I.OBJECT_ID = T.OBJECT_ID AND I.OBJECT_ID = A.OBJECT_ID AND I.OBJECT_ID = C.OBJECT_ID AND T.NAME=::COL0 AND SCHEMA_NAME(T.schema_id)=::COL1 AND I.NAME=::COL2 ORDER BY C.KEY_ORDINAL", new object[] { TableDef[1], TableDef[0], inIndexName });
                            break;
                    }
                }
            }

             return D;
        }

        private DataTable GetTableIndexes(string inTableName)
        {

            //Build the SQL to return the indexes depending on the connection
            DataTable D = null;
            string[] TableDef;
            if (inTableName.IndexOf(".") < 0)
            {
                switch (TypeOfConnection)
                {
                    case ConnectionType.Oracle:
                        D = ExecuteDataTable("SELECT * FROM USER_INDEXES WHERE TABLE_NAME=::COL0", new object[] { inTableName });
                        break;
                    case ConnectionType.SqlServer:
                        // T.NAME is exposed as TABLE_NAME, while each index's own name stays in
                        // I.NAME, the NAME field that ExtractTableSchema compares with the key
                        // name.
                        D = ExecuteDataTable("SELECT I.*, T.NAME AS TABLE_NAME FROM SYS.INDEXES AS I, SYS.TABLES AS T WHERE I.OBJECT_ID = T.OBJECT_ID AND T.NAME=::COL0 AND SCHEMA_NAME()=SCHEMA_NAME(T.schema_id)", new object[] { inTableName });
                        break;
                    case ConnectionType.SqlLite:

                        D = ExecuteDataTable("SELECT * FROM sqlite_master WHERE type='column' AND TBL_NAME=::COL0 ORDER BY NAME", new object[] { inTableName });
                        break;

                }
            }
            else
            {
                TableDef = inTableName.Split(new char[] { '.' });
                if (TableDef.Length == 2)
                {
                    switch (TypeOfConnection)
                    {
                        case ConnectionType.Oracle:
                            D = ExecuteDataTable("SELECT * FROM ALL_INDEXES WHERE TABLE_NAME=::COL0 AND TABLE_OWNER=::COL1", new object[] { TableDef[1], TableDef[0] });
                            break;
                        case ConnectionType.SqlServer:
                            D = ExecuteDataTable("SELECT I.*, T.NAME AS TABLE_NAME FROM SYS.INDEXES AS I, SYS.TABLES AS T WHERE I.OBJECT_ID = T.OBJECT_ID AND T.NAME=::COL0 AND SCHEMA_NAME(T.schema_id)=::COL1", new object[] { TableDef[1], TableDef[0] });
                            break;
                        case ConnectionType.SqlLite:
                            D = ExecuteDataTable("SELECT * FROM sqlite_master WHERE type='column' AND TBL_NAME=::COL0 ORDER BY NAME", new object[] { TableDef[1] });
                            break;


                    }
                }
            }

            return D;
        }
        /// <summary>
        /// Maps an Oracle type name, as written in the data dictionary, to the internal DataType,
        /// using an exact comparison. NUMBER is split by precision and scale, with -1 standing for
        /// a NULL value. For example, (10, 0) gives sqlInt, (12, 2) gives sqlFloat, (20, 4) gives
        /// sqlDecimal, and (-1, 0) gives sqlInt because -1 is not above 10. Any other type name
        /// throws.
        /// </summary>
        private DataType TranslateOracleDataType (string inOracleType, int inPrecision, int inScale)
        {
            //Transform the NUMBER, VARCHAR2 or NVARCHAR2 into the LH Datatypes
            switch (inOracleType)
            {
                case "VARCHAR2":
                    return DataType.sqlVarchar;

                case "NVARCHAR2":
                    return DataType.sqlUnicodeVarchar;

                case "DATE":
                    return  DataType.sqlDate;

                // The order of tests matters: scale 0 with precision up to 10 is an integer, a
                // positive scale with precision up to 15 is a float, and everything else,
                // including a -1 scale, is a decimal.
                case "NUMBER":
                    //Consider decimals
                    if (inScale == 0 && inPrecision <= 10)
                    {
                        return DataType.sqlInt;
                    }
                    else if (inScale > 0 && inPrecision <= 15)
                    {
                        //These could be decimals
                        return DataType.sqlFloat;
                    }
                    else
                    {
                        return DataType.sqlDecimal;
                    }

                case "BLOB":

                    return DataType.sqlBlob;

            }
            throw new Exception("Could not translate Oracle Type. Unsupported by the LocatorHub Platform.");
        }

        /// <summary>
        /// SQL Server counterpart of TranslateOracleDataType, compared case-insensitively. NUMERIC
        /// uses the same precision and scale rule as Oracle NUMBER; for example, NUMERIC(18,0)
        /// gives sqlDecimal because 18 exceeds 10. Type names that are not listed, such as BIGINT
        /// or CHAR, throw.
        /// </summary>
        private DataType TranslateSqlServerDataType (string inSqlServerType, int inPrecision, int inScale)
        {
            switch (inSqlServerType.ToUpper())
            {
                        case "VARCHAR":
                            return DataType.sqlVarchar;
                        case "NVARCHAR":
                            return DataType.sqlUnicodeVarchar;
                        case "DATETIME":
                            return DataType.sqlDate;
                        case "INT":
                            return DataType.sqlInt;
                        case "REAL":
                            return DataType.sqlFloat;
                        case "NUMERIC":
                            //Consider decimals
                            if (inScale == 0 && inPrecision <= 10)
                            {
                                return DataType.sqlInt;
                            }
                            else if (inScale > 0 && inPrecision <= 15)
                            {
                                //These could be decimals
                                return DataType.sqlFloat;
                            }
                            else
                            {
                                return DataType.sqlDecimal;
                            }
                        case "VARBINARY":
                            return DataType.sqlBlob;

              }
            throw new Exception("Could not translate SQLServer Type. Unsupported by the LocatorHub Platform.");            
        }


        //A function to return some information about a table
        public string[] ListColumnsInTable(string TableName)
        {

            // Lists a table's column names. Oracle names come back in alphabetical order. Unknown
            // connections and names with more than one dot give an empty array.
            List<string> Tables = new List<string>();
            string[] TableDef;

            if (TableName.IndexOf(".") < 0)
            {
                switch (TypeOfConnection)
                {
                    case ConnectionType.Oracle:
                        using (IDataReader D = ExecuteDataReader("SELECT COLUMN_NAME FROM USER_TAB_COLUMNS WHERE TABLE_NAME=::COL0 ORDER BY COLUMN_NAME", new object[] { TableName }))
                        {
                            while (D.Read())
                            {
                                Tables.Add(Convert.ToString(D.GetValue(0)));
                            }
                        }
                        break;

                    // Columns of a table and of a view with the same name are merged by UNION,
                    // which also removes duplicates. ::COL0 appears in both halves and binds to
                    // the one parameter.
                    case ConnectionType.SqlServer:
                        //SqlServer cannot distreguish between Tables and Views in the Metadata system views
                        using (IDataReader D = ExecuteDataReader("SELECT C.NAME FROM SYS.ALL_COLUMNS AS C, SYS.TABLES AS T WHERE C.OBJECT_ID = T.OBJECT_ID AND T.NAME=::COL0 AND SCHEMA_NAME()=SCHEMA_NAME(T.schema_id) UNION SELECT C.NAME FROM SYS.ALL_COLUMNS AS C, SYS.VIEWS AS T WHERE C.OBJECT_ID = T.OBJECT_ID AND T.NAME=::COL0 AND SCHEMA_NAME()=SCHEMA_NAME(T.schema_id) ORDER BY C.NAME", new object[] { TableName }))
                        {
                            while (D.Read())
                            {
                                Tables.Add(Convert.ToString(D.GetValue(0)));
                            }
                        }
                        break;

                    case ConnectionType.SqlLite:
                        
                        using (IDataReader D2 = this.ExecuteDataReader("PRAGMA  table_info(" + TableName + ")", new object[] { }))
                        {
                            while (D2.Read())
                            {
                                Tables.Add(Convert.ToString(D2.GetValue(1)));
                            }
                        }
                        break;

                }
            }
            else
            {
                TableDef = TableName.Split(new char[] { '.' });
                if (TableDef.Length == 2)
                {
                    switch (TypeOfConnection)
                    {
                        case ConnectionType.Oracle:
                            using (IDataReader D = ExecuteDataReader("SELECT COLUMN_NAME FROM ALL_TAB_COLUMNS WHERE TABLE_NAME=::COL0 AND OWNER=::COL1 ORDER BY COLUMN_NAME", new object[] { TableDef[1], TableDef[0] }))
                            {
                                while (D.Read())
                                {
                                    Tables.Add(Convert.ToString(D.GetValue(0)));
                                }
                            }

                            break;
                        case ConnectionType.SqlServer:

                            //Search the column definitions for two types. Tables and then Views

                            using (IDataReader D = ExecuteDataReader("SELECT C.NAME FROM SYS.ALL_COLUMNS AS C, SYS.TABLES AS T WHERE C.OBJECT_ID = T.OBJECT_ID AND T.NAME=::COL0 AND SCHEMA_NAME(T.schema_id)=::COL1  UNION SELECT C.NAME FROM SYS.ALL_COLUMNS AS C, SYS.VIEWS AS T WHERE C.OBJECT_ID = T.OBJECT_ID AND T.NAME=::COL0 AND SCHEMA_NAME(T.schema_id)=::COL1 ORDER BY C.NAME", new object[] { TableDef[1], TableDef[0] }))
                            {
                                while (D.Read())
                                {
                                    Tables.Add(Convert.ToString(D.GetValue(0)));
                                }
                            }
                            break;
                        case ConnectionType.SqlLite:
                            using (IDataReader D = ExecuteDataReader("SELECT NAME FROM sqlite_master WHERE type='column' AND TBL_NAME=::COL0 ORDER BY NAME", new object[] { TableDef[1]}))
                            {
                                while (D.Read())
                                {
                                    Tables.Add(Convert.ToString(D.GetValue(0)));
                                }
                            }
                            break;
                            
                    }
                }
            }

            return Tables.ToArray();

       }

        /// <summary>
        /// Returns a table's storage location. On Oracle it is the tablespace from USER_TABLES. On
        /// SQL Server it is the filegroup of the SYSINDEXES row with INDID below 2, which is the
        /// heap or clustered index that holds the data. SQLite and Unknown connections return an
        /// empty string.
        /// </summary>
        public string TableGetTablespace (string tableName)
        {
            //Gets the tablespace for a table
            string returnValue = string.Empty;

            string sql=string.Empty;


            switch (TypeOfConnection)
            {
                case ConnectionType.Oracle:
                    sql = "SELECT TABLESPACE_NAME FROM USER_TABLES WHERE TABLE_NAME = ::COL0";
                    // The as operator turns a missing row or a NULL tablespace into null instead
                    // of throwing.
                    returnValue =  ExecuteScalar(sql, new object[] { tableName }) as string;
                    break;

                case ConnectionType.SqlServer:

                    sql = "SELECT F.GROUPNAME FROM SYSFILEGROUPS F, SYSINDEXES I WHERE I.ID = OBJECT_ID(::COL0) AND I.INDID < 2 AND I.GROUPID = F.GROUPID";
                    // With a direct cast, a missing row gives null, while a DBNull result raises
                    // InvalidCastException.
                    returnValue = (string)ExecuteScalar(sql, new object[] { tableName });

                    break;
            }

            return returnValue;

        }

        /// <summary>
        /// Index counterpart of TableGetTablespace. It uses USER_INDEXES on Oracle, and on SQL
        /// Server the filegroup of the first SYSINDEXES row with that name, whichever table it
        /// belongs to. Other connections return an empty string.
        /// </summary>
        public string IndexGetTablespace(string indexName)
        {
            //Gets the tablespace for an index
            string returnValue = string.Empty;

            string sql = string.Empty;


            switch (TypeOfConnection)
            {
                case ConnectionType.Oracle:
                    sql = "SELECT TABLESPACE_NAME FROM USER_INDEXES WHERE INDEX_NAME = ::COL0";
                    returnValue = ExecuteScalar(sql, new object[] { indexName }) as string;
                    break;

                case ConnectionType.SqlServer:

                    sql = "SELECT F.GROUPNAME FROM SYSFILEGROUPS F, SYSINDEXES I WHERE I.NAME = ::COL0 AND F.GROUPID = I.GROUPID";
                    returnValue = (string)ExecuteScalar(sql, new object[] { indexName });

                    break;
            }

            return returnValue;

        }

      

        #endregion
        #region Data Methods

        /// <summary>
        /// Runs a query and returns an open reader, which the caller must dispose; every caller in
        /// this class does so with a using block. The command is disposed as the using block exits.
        /// Any exception is caught and thrown again to the caller.
        /// </summary>
        public IDataReader ExecuteDataReader(string SqlStatement, object[] Parameters)
        {
            try
            {
                // On an Unknown connection BuildCommand returns null, so the call on cmnd fails
                // with NullReferenceException; the same holds for ExecuteNonQuery and
                // ExecuteScalar.
                using (IDbCommand cmnd = BuildCommand(SqlStatement, Parameters))
                {
                    return cmnd.ExecuteReader();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }


        /// <summary>
        /// Runs a statement whose result is not needed. With Parameters null, the text is sent
        /// verbatim and no ::COLn token is rewritten, which is why the DDL callers in this class
        /// pass null.
        /// </summary>
        public void ExecuteNonQuery(string SqlStatement, object[] Parameters)
        {
            try
            {
                using (IDbCommand cmnd = BuildCommand(SqlStatement, Parameters))
                {
                    cmnd.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Returns the provider's affected-row count. On SQL Server, statements other than INSERT,
        /// UPDATE and DELETE report -1.
        /// </summary>
        public int ExecuteNonQueryRowsAffected(string SqlStatement, object[] Parameters)
        {
            try
            {
                using (IDbCommand cmnd = BuildCommand(SqlStatement, Parameters))
                {
                    //This does return rows affected!
                    return cmnd.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Draws the next number from a sequence made by CreateSequence. SQLite and Unknown
        /// connections get -1.
        /// </summary>
        public long NextSequenceValue(string SequenceName)
        {
            try
            {

                switch (TypeOfConnection)
                {

                    // Trace for a table seeded at 100: the first call inserts SeqID 100 and
                    // deletes nothing else; the next inserts 101 and deletes 100. The table
                    // therefore keeps one row between calls, and because IDENTITY values are not
                    // reused after a delete, the numbers keep rising.
                    case ConnectionType.SqlServer:

                        //For SQLServer an index column is in the Table to simulate the sequence.
                        //This needs to do the table call, delete everything from the table, then return the number
                        //for that row
                        //The algorithm below does this in the order shown below.

                        //1. Insert a new value blindy, cannot be garenteed to be unique
                        long newValue = this.ExecuteInsertwithIdentity(SequenceName, new string[] { "SeqVal" }, "SeqID", "", new object[] { "a" });

                        //2. Delete all the rows in the table that do not have that number
                        //This will make sure we always have one row and it will be sequenced.
                        this.ExecuteNonQuery("DELETE FROM " + SequenceName + " WHERE SeqID<>::COL0", new object[] { newValue });

                        //3. Return that value
                        return  newValue;



                    // Each NEXTVAL read advances the Oracle sequence, so a number is consumed even
                    // if the caller never uses it.
                    case ConnectionType.Oracle:

                        //Oracle requires a DUAL table call to increment a sequence
                        //Return the value
                        using (IDataReader D = ExecuteDataReader("SELECT " + SequenceName + ".NEXTVAL FROM DUAL", null))
                        {
                            D.Read();
                            return Convert.ToInt64(D.GetValue(0));
                        }

                }
                return -1;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }


        /// <summary>
        /// Fills a DataSet through the provider's data adapter. The connection is already open, so
        /// Fill leaves it open afterwards. On an Unknown connection BuildCommand returns null, and
        /// the default branch returns null without raising an error.
        /// </summary>
        public DataSet ExecuteDataSet(string SqlStatement, object[] Parameters)
        {

            //A function that opens a command and returns the data in the command as a dataset

            try
            {
                using (IDbCommand cmnd = BuildCommand(SqlStatement, Parameters))
                {
                    DataSet D = new DataSet();

                  switch (TypeOfConnection)
                    {
                        case ConnectionType.SqlServer:
                           var a = new SqlDataAdapter((SqlCommand)cmnd);
                            a.Fill(D);
                            break;
                        case ConnectionType.Oracle:
                             var b = new OracleDataAdapter((OracleCommand)cmnd);
                             b.Fill(D);
                            break;
                        case ConnectionType.SqlLite:
                            using (var b2 = new SQLiteDataAdapter((SQLiteCommand)cmnd))
                            {
                                b2.Fill(D);
                            }
                            break;
                        default:
                            D = null;
                            break;

                    }
                  return D;
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Same as ExecuteDataSet but fills a single DataTable, which most catalog lookups in this
        /// class read by column name. Parameters is a params array, so values can also be listed
        /// directly after the SQL text.
        /// </summary>
        public DataTable ExecuteDataTable(string SqlStatement, params object[] Parameters)
        {

            //A function that opens a command and returns the data in the command as a datatable

            try
            {
                using (IDbCommand cmnd = BuildCommand(SqlStatement, Parameters))
                {
                    DataTable D = new DataTable();

                    switch (TypeOfConnection)
                    {
                        case ConnectionType.SqlServer:
                            var a = new SqlDataAdapter((SqlCommand)cmnd);
                            a.Fill(D);
                            break;
                        case ConnectionType.Oracle:
                            var b = new OracleDataAdapter((OracleCommand)cmnd);
                            b.Fill(D);
                            break;
                        case ConnectionType.SqlLite:

                            using (var c = new SQLiteDataAdapter((SQLiteCommand)cmnd))
                            {
                                c.Fill(D);

                                //For each Colum, if it contains a table name in the form Table.ColumnName
                                //just keep the column name, i.e get rid of the table name
                                foreach (DataColumn dc in D.Columns)
                                {
                                    // Example: a column reported as ADDR.NAME becomes NAME.
                                    // Because the name is split on every dot and element 1 is
                                    // kept, a.b.c becomes b. If the new name already exists in the
                                    // table, DataTable rejects it with DuplicateNameException.
                                    if (dc.ColumnName.Contains("."))
                                    {
                                        dc.ColumnName = dc.ColumnName.Split(new char [] {'.'})[1];
                                    }
                                }

                            }
                            break;
                        default:
                            D = null;
                            break;
                    }

                    return D;
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }


        #region Bulk Inserts

        /// <summary>
        /// Inserts one row and returns the identity value it received. values must line up one to
        /// one with Columns. IdentityColumnName and IdentitySequenceName are used only on Oracle,
        /// where the value comes from a sequence rather than from the table. Unknown connections
        /// insert nothing and return -1.
        /// </summary>
        public long ExecuteInsertwithIdentity(string TableName, string[] Columns, string IdentityColumnName, string IdentitySequenceName, object[] values)
        {
            
            //Declare variables
            long newval;

            switch (TypeOfConnection)
            {
                case ConnectionType.Oracle:

                    //Build the sequence name if required
                    if (string.IsNullOrEmpty(IdentitySequenceName))
                    {
                        // Defaults to the same SEQ_<table>_<column> name that CreateTable creates.
                        IdentitySequenceName = "SEQ_" + TableName + "_" + IdentityColumnName;
                    }


                     //First step is to pull the nextval from the sequence for the Unique int column
                     using (IDataReader D = ExecuteDataReader("SELECT " + IdentitySequenceName + ".NEXTVAL FROM DUAL", null))
                     {
                         // The number is fetched first so it can be both inserted and returned.
                         // The INSERT then gets one extra placeholder: with two columns the VALUES
                         // list is ::COL0, ::COL1, ::COL2, and AppendArrays puts the new number
                         // last so it binds to ::COL2, matching the identity column listed last.
                         D.Read();
                        newval = Convert.ToInt64(D.GetValue(0));
                     }

                    //Next build the Oracle SQL to insert into the table
                    ExecuteNonQuery("INSERT INTO " + TableName + " (" + CommaAppend(Columns) + "," + IdentityColumnName + " ) VALUES (" + CommaAppendColumnPlaceholders(Columns.Length + 1) + " )", AppendArrays(values, new object[] { newval }));

                    //Return the new value
                    return newval;

                // The INSERT and SELECT @@IDENTITY are sent as one batch, and the reader returns
                // the value. @@IDENTITY is the last identity generated on the connection in any
                // scope, so a trigger that inserts into another identity table would change it.
                case ConnectionType.SqlServer:
                    //Build the SQL Server SQL to insert into the table and return the Maximum value
                    using (IDataReader D2 = ExecuteDataReader("INSERT INTO " + TableName + " (" + CommaAppend(Columns) + " ) VALUES (" + CommaAppendColumnPlaceholders(Columns.Length) + "); SELECT @@IDENTITY", values))
                    {
                        D2.Read();
                        return Convert.ToInt64(D2.GetValue(0));
                    }

                // last_insert_rowid() gives the rowid of the inserted row, which equals the value
                // of an INTEGER PRIMARY KEY column when the table has one.
                case ConnectionType.SqlLite:

                    //Build the SqlLite SQL to insert into the table and return the Maximum value
                    using (IDataReader D3 = ExecuteDataReader("INSERT INTO " + TableName + " (" + CommaAppend(Columns) + " ) VALUES (" + CommaAppendColumnPlaceholders(Columns.Length) + "); SELECT last_insert_rowid() AS RecordID", values))
                    {
                        D3.Read();
                        return Convert.ToInt64(D3.GetValue(0));
                    }

                default:

                    return -1;

            }

        }


        /// <summary>
        /// Returns the first column of the first row. A query with no rows gives null, and a NULL
        /// value gives DBNull.
        /// </summary>
        public object ExecuteScalar(string SqlStatement, object[] Parameters)
        {
            try
            {
                using (IDbCommand cmnd = BuildCommand(SqlStatement, Parameters))
                {
                    return cmnd.ExecuteScalar();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

        }

     
        /// <summary>
        /// A Function to create A Reusable Prepared command object for repeattedly performing an bulk
        /// insert operation on a table with an identity column that contains a sequential integer identifier
        /// generally this is the primary key.
        /// </summary>
        /// <param name="TableName">The name of the table to be inserted into</param>
        /// <param name="Columns">The columns in the order they are going to be supplied in</param>
        /// <param name="IdentityColumnName">The name of the identity column</param>
        /// <param name="IdentitySequenceName">Not Required for Oracle but must be passed as Null</param>
        /// <returns></returns>
        public PreparedCommand ConstructPreparedCommandForInsertWithIdentity (string TableName, string[] Columns, string IdentityColumnName, string IdentitySequenceName, DataType[] fieldTypes)
        {
            //Depending on the database connection, build appropriate table insert SQL
            IDbCommand SqlToRun;

            // Builds a reusable parameterised insert whose parameters carry types but no values
            // yet. fieldTypes must line up with Columns. Unknown connections get null.
            switch (TypeOfConnection)
            {
                case ConnectionType.Oracle:
 
                    //Build the sequence name if required
                    if (string.IsNullOrEmpty(IdentitySequenceName))
                    {
                        IdentitySequenceName = "SEQ_" + TableName + "_" + IdentityColumnName;
                    }

                    // Oracle takes one more placeholder than there are columns, for the identity
                    // value. Its type slot comes from new DataType[1], which holds the enum's
                    // default value. The sequence name is passed to PreparedCommand together with
                    // the command.
                    string sql = "INSERT INTO " + TableName + " (" + CommaAppend(Columns) + "," + IdentityColumnName + " ) VALUES (" + CommaAppendColumnPlaceholders(Columns.Length + 1) + ")";

                    //Next build the Oracle SQL to insert into the table

                    SqlToRun = BuildPreparedCommand(sql, AppendTypeArrays(fieldTypes, new DataType[1]));

                    //Return the prepared command
                    return new PreparedCommand(this, SqlToRun, IdentitySequenceName);

                // SQL Server appends SELECT @@IDENTITY to the same batch, and the SQLite branch
                // below appends last_insert_rowid(), so executing the command yields the new
                // identity as a result row. Neither branch passes a sequence name.
                case ConnectionType.SqlServer:

                    //Build the SQL

                    sql = "INSERT INTO " + TableName + " (" + CommaAppend(Columns) + " ) VALUES (" + CommaAppendColumnPlaceholders(Columns.Length) + "); SELECT @@IDENTITY";

                    SqlToRun = BuildPreparedCommand(sql, fieldTypes);
                    //Return the prepared command
                    return new PreparedCommand(this, SqlToRun, "");
               
                         case ConnectionType.SqlLite:



                    //Build the SQL

                    sql = "INSERT INTO " + TableName + " (" + CommaAppend(Columns) + " ) VALUES (" + CommaAppendColumnPlaceholders(Columns.Length) + "); SELECT last_insert_rowid() AS RecordID";

                    SqlToRun = BuildPreparedCommand(sql, fieldTypes);
                    //Return the prepared command
                    return new PreparedCommand(this, SqlToRun, "");
               

                default:

                    return null;





            }

        }
         /// <summary>
        /// A Function to create A Reusable Prepared command object for repeattedly performing an bulk
        /// insert operation on a table with an identity column that contains a sequential integer identifier
        /// generally this is the primary key.
        /// </summary>
        /// <param name="TableName">The name of the table to be inserted into</param>
        /// <param name="Columns">The columns in the order they are going to be supplied in</param>
        /// <param name="IdentityColumnName">The name of the identity column</param>
        /// <param name="IdentitySequenceName">Not Required for Oracle but must be passed as Null</param>
        /// <returns></returns>
        public PreparedCommand ConstructPreparedCommandForInsertWithIdentityNoReturnValue(string tableName, string[] columns, string identityColumnName, string identitySequenceName, DataType[] dataTypes)
        {
            //Depending on the database connection, build appropriate table insert SQL
            switch (TypeOfConnection)
            {
                // Unlike ConstructPreparedCommandForInsertWithIdentity, the Oracle branch fills
                // the identity column with NEXTVAL inside the VALUES list, so the placeholder
                // count equals columns.Length and dataTypes needs no extra slot. SQL Server and
                // SQLite leave the identity column to the database, so identityColumnName is
                // ignored there.
                case ConnectionType.Oracle:

                    //Build the sequence name if required
                    if (string.IsNullOrEmpty(identitySequenceName))
                    {
                        identitySequenceName = "SEQ_" + tableName + "_" + identityColumnName;
                    }

                    //Next build the Oracle SQL to insert into the table
                    return this.ConstructPreparedCommand("INSERT INTO " + tableName + " (" + CommaAppend(columns) + " ," + identityColumnName + " ) VALUES (" + CommaAppendColumnPlaceholders(columns.Length) + ", " + identitySequenceName + ".NEXTVAL) ", dataTypes);

                case ConnectionType.SqlServer:

                    //Build the SQL
                    return this.ConstructPreparedCommand("INSERT INTO " + tableName + " (" + CommaAppend(columns) + " ) VALUES (" + CommaAppendColumnPlaceholders(columns.Length) + ") ", dataTypes);

                case ConnectionType.SqlLite:

                    //Build the SQL and return the prepared command
                    return this.ConstructPreparedCommand("INSERT INTO " + tableName + " (" + CommaAppend(columns) + " ) VALUES (" + CommaAppendColumnPlaceholders(columns.Length) + ") ", dataTypes);

                default:

                    return null;

            }

        }
        /// <summary>
        /// A General function to create a prepared command from an SQL Statement
        /// </summary>
        /// <param name="inSql"></param>
        /// <param name="fieldTypes"></param>
        /// <returns></returns>
        public PreparedCommand ConstructPreparedCommand (string inSql, params DataType[] fieldTypes)
        {
             //Depending on the database connection, build appropriate table insert SQL
            IDbCommand SqlToRun = BuildPreparedCommand(inSql, fieldTypes);

            //Return the prepared command
            return new PreparedCommand(this,SqlToRun);
        }
            
        
        /// <summary>
        /// Returns the row-limit fragment only when the requested position is where the dialect
        /// expects it. Oracle and SQLite need WhereClause, and SQL Server needs FollowingSelectStatement. Any
        /// other combination returns an empty string, so callers usually ask for both positions and
        /// place each result.
        /// </summary>
        public string MaxRecordClause(long numRecords, MaxRecordClausePosition inPosition, bool bIncludeAnd = false)
        {
            // Example with 50 records: Oracle with WhereClause gives "ROWNUM<=50", or " AND
            // ROWNUM<=50" when bIncludeAnd is set. SQL Server with FollowingSelectStatement gives
            // "TOP 50". SQLite with WhereClause gives " LIMIT 50 ". bIncludeAnd affects only the
            // Oracle text, and the SQLite LIMIT must be placed after the conditions, not among
            // them.
            switch (TypeOfConnection)
            {
                case  ConnectionType.Oracle:
                    if (inPosition == MaxRecordClausePosition.WhereClause)
                    {
                        return (bIncludeAnd ? " AND " : "") +  "ROWNUM<=" + numRecords.ToString();
                    }
                    break;

                case ConnectionType.SqlServer:
                    if (inPosition == MaxRecordClausePosition.FollowingSelectStatement)
                    {
                        return "TOP " + numRecords.ToString();
                    }
                break;

                case ConnectionType.SqlLite:
                    if (inPosition == MaxRecordClausePosition.WhereClause)
                    {
                        return " LIMIT " + numRecords.ToString() + " ";
                    }
                    break;
            
            }
            return "";
        }

        /// <summary>
        /// Sustitutes Wildcard characters * and ? in a query text to % and _
        /// </summary>
        /// <param name="Text"></param>
        /// <returns></returns>
        public string SubstituteWildcards (string Text)
        {
            // There is no escape handling: every * and ? in Text is converted, including ones
            // meant literally. A null Text throws NullReferenceException.
            return Text.Replace("*", "%").Replace("?", "_");
        }
        /// <summary>
        /// Method to execute an insert using the constructed command object that also has an identity/sequence column added
        /// which in Oracle is usually the primary key
        /// </summary>
        /// <param name="TableName">The name of the table to insert into</param>
        /// <param name="Columns">The columns to insert data into, all these must be supplied. Insert is &gt;one by one, in the correct order and same number as this column list</param>
        /// <param name="IdentityColumnName">This is the column that will be automatically supplied with a high-watermark (Maximum value) + 1 entry when you insert rows</param>
        /// <param name="IdentitySequenceName">Required for Oracle because it does not have automatically incrementing identity columns use SqlServer also supported</param>
        /// <param name="values"></param>
        public void ExecuteInsertWithIdentityNoReturnValue(string TableName, string[] Columns, string IdentityColumnName, string IdentitySequenceName, object[] values)
        {
             //Determine database connection. Run a different piece of SQL for Oracle and SqlServer
          switch (TypeOfConnection)
            {
                // NEXTVAL is taken inside the INSERT itself, so the row gets its number without a
                // separate round trip and the value is not reported back. Placeholders match
                // Columns one to one.
                case ConnectionType.Oracle:

                    //Build the sequence name if required
                    if (string.IsNullOrEmpty(IdentitySequenceName))
                    {
                        IdentitySequenceName = "SEQ_" + TableName + "_" + IdentityColumnName;
                    }

                       //Next build the Oracle SQL to insert into the table
                       ExecuteNonQuery("INSERT INTO " + TableName + " (" + CommaAppend(Columns) + "," + IdentityColumnName + " ) VALUES (" + CommaAppendColumnPlaceholders(Columns.Length) + ", " + IdentitySequenceName + ".NEXTVAL) ", values);

                    break;

                // SQL Server and SQLite generate the identity themselves, so IdentityColumnName
                // and IdentitySequenceName are not used. Unknown connections insert nothing.
                case ConnectionType.SqlServer:
                       //Build the SQL

                        this.ExecuteNonQuery("INSERT INTO " + TableName + " (" + CommaAppend(Columns) + " ) VALUES (" + CommaAppendColumnPlaceholders(Columns.Length) + ") ", values);

                    break;

                case ConnectionType.SqlLite:
                    //Build the SQL
                       this.ExecuteNonQuery("INSERT INTO " + TableName + " (" + CommaAppend(Columns) + " ) VALUES (" + CommaAppendColumnPlaceholders(Columns.Length) + ") ", values);
 
                    break;
            
            }

        }

        /// <summary>
        /// Method to execute an insert
        /// </summary>
        /// <param name="TableName">The name of the table to insert into</param>
        /// <param name="Columns">The columns to insert data into, all these must be supplied. Insert is &gt;one by one, in the correct order and same number as this column list</param>
          /// <param name="values"></param>
        public void ExecuteInsert(string TableName, string[] Columns, object[] values)
        {
             //Determine database connection. Run a different piece of SQL for Oracle and SqlServer
          switch (TypeOfConnection)
            {
                // Plain insert with no identity handling. The statement is built the same way for
                // all three dialects, and Unknown connections insert nothing.
                case ConnectionType.Oracle:

                   
                       //Next build the Oracle SQL to insert into the table
                       ExecuteNonQuery("INSERT INTO " + TableName + " (" + CommaAppend(Columns) + ") VALUES (" + CommaAppendColumnPlaceholders(Columns.Length) + ") ", values);

                    break;

                case ConnectionType.SqlServer:
                       //Build the SQL

                        this.ExecuteNonQuery("INSERT INTO " + TableName + " (" + CommaAppend(Columns) + " ) VALUES (" + CommaAppendColumnPlaceholders(Columns.Length) + ") ", values);

                    break;

                case ConnectionType.SqlLite:
                    //Build the SQL
                       this.ExecuteNonQuery("INSERT INTO " + TableName + " (" + CommaAppend(Columns) + " ) VALUES (" + CommaAppendColumnPlaceholders(Columns.Length) + ") ", values);
 
                    break;
            
            }

        }


     

       /// <summary>
        /// A method to construct a commaseparated list of placeholder values for Parameterised Queries/Inserts
        /// </summary>
        /// <param name="count">The number of distinct columns (i.e. number of times to append)</param>
        /// <returns></returns>
        private string CommaAppendColumnPlaceholders (int count)
        {
            // Produces the neutral placeholders that BuildCommand later rewrites: count 3 gives
            // "::COL0, ::COL1, ::COL2", and count 0 gives an empty string. Numbering starts at 0,
            // so token n binds to Parameters[n].
            StringBuilder s = new StringBuilder(256);
            s.Length = 0;
            for (int i = 0; i < count; i++)
            {
                if (i == 0)
                {
                    s.Append("::COL" + i.ToString());
                }
                else
                {
                    s.Append(", ::COL" + i.ToString());
                }
            }
            return s.ToString();
        }

        /// <summary>
        /// Method to append two arrays of objects together
        /// </summary>
        /// <param name="arr1"></param>
        /// <param name="arr2"></param>
        /// <returns></returns>
        private object[] AppendArrays (object[] arr1, object[] arr2)
        {
            // Concatenates in order, arr1 first, so existing values keep their indices and arr2's
            // items take the following placeholder numbers. A null array throws
            // ArgumentNullException from AddRange.
            List<object> objs = new List<object>();
            objs.AddRange(arr1);
            objs.AddRange(arr2);
            return objs.ToArray();
        }

        /// <summary>
        /// Counterpart of AppendArrays for parameter types, keeping the type list aligned with the
        /// placeholder numbers.
        /// </summary>
        private DataType[] AppendTypeArrays(DataType[] arr1, DataType[] arr2)
        {
            List<DataType> objs = new List<DataType>();
            objs.AddRange(arr1);
            objs.AddRange(arr2);
            return objs.ToArray();
        }

        #endregion

        #endregion
        #region LOb Methods

        /// <summary>
        /// Reads a binary value from the first column of the first row. Later rows are ignored, and
        /// no rows give null. The using block disposes the reader even on the early return. A NULL
        /// value fails the byte[] cast.
        /// </summary>
        public byte[] ExecuteReadLob(string SqlStatement, object[] Parameters)
        {
            using (IDataReader dr = ExecuteDataReader(SqlStatement, Parameters))
            {
                while (dr.Read())
                {
                    return (byte[])dr.GetValue(0);
                }
            }
            return null;
        }
        #endregion

        #region Private Methods

        private IDbCommand BuildCommand(string SqlStatement, object[] Parameters)
        {


            switch (TypeOfConnection)
            {
                case ConnectionType.SqlServer:


                    SqlCommand cmd = ((SqlConnection)_Connection).CreateCommand();
                    cmd.CommandType = CommandType.Text;
                    // A null _Transaction casts to null, which leaves the command outside any
                    // transaction.
                    cmd.Transaction = (SqlTransaction)this._Transaction;
                    if (Parameters != null)
                    {
                        int i;
                        SqlParameter aParam;
                        //Create a very simple Sql Command
                        i = 0;
                        //Copy the SQL command to a new string in case we accidentally
                        //overwrite it
                        cmd.CommandText = SubstituteParameterValues(SqlStatement, Parameters.Length);
                        foreach (object O in Parameters)
                        {
                            aParam = new SqlParameter();
                            aParam.ParameterName = "@col" + i.ToString();
                            // null is replaced with DBNull so the database receives SQL NULL. The
                            // provider infers each parameter's type from its value.
                            if (O == null)
                            {
                                aParam.Value = System.DBNull.Value;
                            }
                            else
                            {
                                aParam.Value = O;
                            }
                            cmd.Parameters.Add(aParam);
                            i = i + 1;
                        }
                    }
                    else
                    {
                        // Without parameters the text is used verbatim, so any ::COLn token left
                        // in it reaches the server unchanged.
                        cmd.CommandText = SqlStatement;
                    }

                    cmd.CommandTimeout = this._DefaultCommandTimeout;
                    return cmd;
                case ConnectionType.Oracle:

                    OracleCommand cmd2 = ((OracleConnection)_Connection).CreateCommand();
                    cmd2.CommandType = CommandType.Text;
                    cmd2.Transaction = (OracleTransaction)this._Transaction;
                    int j;
                    OracleParameter aParam2 ;
                    if (Parameters != null)
                    {
                        //Create a very simple Sql Command
                        j =0;
                        //Copy the SQL command to a new string in case we accidentally
                        //overwrite it
                        cmd2.CommandText = SubstituteParameterValues(SqlStatement, Parameters.Length);
                        
                        foreach (object O in Parameters)
                        {
                            aParam2 = new OracleParameter();
                            // OracleClient parameter names carry no colon prefix; the colon
                            // appears only in the command text produced by
                            // SubstituteParameterValues.
                            aParam2.ParameterName = "col" + j.ToString();
                            if (O == null)
                            {
                                aParam2.Value = System.DBNull.Value;
                            }
                            else
                            {
                                aParam2.Value = O;
                            }
                            cmd2.Parameters.Add(aParam2);
                            j = j + 1;
                        }
                    }
                    else
                    {
                        cmd2.CommandText = SqlStatement;
                    }

                    cmd2.CommandTimeout = this._DefaultCommandTimeout;
                    return cmd2;

                    case ConnectionType.SqlLite:


					    var cmd3 = ((SQLiteConnection)_Connection).CreateCommand();
					    cmd3.CommandType = CommandType.Text;
					    cmd3.Transaction = (SQLiteTransaction)this._Transaction;

                        if (Parameters != null)
                        {
                            int i;
                            SQLiteParameter aParam;
                            //Create a very simple Sql Command
                            i = 0;
                            //Copy the SQL command to a new string in case we accidentally
                            //overwrite it
                            cmd3.CommandText = SubstituteParameterValues(SqlStatement, Parameters.Length);
                            foreach (object O in Parameters)
                            {
                                aParam = new SQLiteParameter();
                                aParam.ParameterName = "@col" + i.ToString();
                                if (O == null)
                                {
                                    aParam.Value = System.DBNull.Value;
                                }
                                else
                                {
                                    aParam.Value = O;
                                }
                                cmd3.Parameters.Add(aParam);
                                i = i + 1;
                            }
                        }
                        else
                        {
                            cmd3.CommandText = SqlStatement;
                        }

                        cmd3.CommandTimeout = this._DefaultCommandTimeout;
                        return cmd3;

                default:
                    return null;
            }

        }

        /// <summary>
        /// Same shape as BuildCommand, but each parameter gets a declared type from ParameterTypes,
        /// and no values are set here. A DataType without a case, such as sqlIdentity, leaves the
        /// provider's default type.
        /// </summary>
        private IDbCommand BuildPreparedCommand(string SqlStatement, DataType[] ParameterTypes)
        {
            switch (TypeOfConnection)
            {
                case ConnectionType.SqlServer:

                    SqlCommand cmd = ((SqlConnection)_Connection).CreateCommand();
                    cmd.CommandType = CommandType.Text;
                    cmd.Transaction = (SqlTransaction)this._Transaction;
                    if (ParameterTypes != null)
                    {
                        int i;
                        SqlParameter aParam;
                        //Create a very simple Sql Command
                        i = 0;
                        //Copy the SQL command to a new string in case we accidentally
                        //overwrite it
                        cmd.CommandText = SubstituteParameterValues(SqlStatement, ParameterTypes.Length);
                        foreach (DataType O in ParameterTypes)
                        {
                            aParam = new SqlParameter();
                            aParam.ParameterName = "@col" + i.ToString();
                            switch (O)
                            {
                                case DataType.sqlBlob:
                                    // sqlBlob maps to SqlDbType.Binary, the fixed-length binary
                                    // type.
                                    aParam.SqlDbType = System.Data.SqlDbType.Binary;
                                    break;
                                case DataType.sqlDate:
                                    aParam.SqlDbType = System.Data.SqlDbType.DateTime;
                                    break;
                                case DataType.sqlDecimal:
                                    aParam.SqlDbType = System.Data.SqlDbType.Decimal;
                                    break;
                                case DataType.sqlFloat:
                                    aParam.SqlDbType = System.Data.SqlDbType.Float;
                                    break;
                                case DataType.sqlInt:
                                    aParam.SqlDbType = System.Data.SqlDbType.Int;
                                    break;
                                case DataType.sqlVarchar:
                                    aParam.SqlDbType = System.Data.SqlDbType.VarChar;
                                    break;
                                case DataType.sqlUnicodeVarchar:
                                    aParam.SqlDbType = System.Data.SqlDbType.NVarChar;
                                    break;

                            }
                            cmd.Parameters.Add(aParam);
                            i = i + 1;
                        }
                    }
                    else
                    {
                        cmd.CommandText = SqlStatement;
                    }

                    cmd.CommandTimeout = this._DefaultCommandTimeout;
                    return cmd;
                case ConnectionType.Oracle:

                    OracleCommand cmd2 = ((OracleConnection)_Connection).CreateCommand();
                    cmd2.CommandType = CommandType.Text;
                    cmd2.Transaction = (OracleTransaction)this._Transaction;
                    int j;
                    OracleParameter aParam2;
                    if (ParameterTypes != null)
                    {
                        //Create a very simple Sql Command
                        j = 0;
                        //Copy the SQL command to a new string in case we accidentally
                        //overwrite it
                        cmd2.CommandText = SubstituteParameterValues(SqlStatement, ParameterTypes.Length);

                        foreach (DataType O in ParameterTypes)
                        {
                            aParam2 = new OracleParameter();
                            aParam2.ParameterName = "col" + j.ToString();
                            switch (O)
                            {
                                case DataType.sqlBlob:
                                    aParam2.OracleType = System.Data.OracleClient.OracleType.Blob;
                                    break;
                                case DataType.sqlDate:
                                    aParam2.OracleType = System.Data.OracleClient.OracleType.DateTime;
                                    break;
                                case DataType.sqlDecimal:
                                    aParam2.OracleType = System.Data.OracleClient.OracleType.Number;
                                    break;
                                case DataType.sqlFloat:
                                    aParam2.OracleType = System.Data.OracleClient.OracleType.Double;
                                    break;
                                case DataType.sqlInt:
                                    aParam2.OracleType = System.Data.OracleClient.OracleType.Int32;
                                    break;
                                case DataType.sqlVarchar:
                                    aParam2.OracleType = System.Data.OracleClient.OracleType.VarChar;
                                    break;
                                case DataType.sqlUnicodeVarchar:
                                    aParam2.OracleType = System.Data.OracleClient.OracleType.NVarChar;
                                    break;

                            }
                            cmd2.Parameters.Add(aParam2);
                            j = j + 1;
                        }
                    }
                    else
                    {
                        cmd2.CommandText = SqlStatement;
                    }

                    cmd2.CommandTimeout = this._DefaultCommandTimeout;
                    return cmd2;
                case ConnectionType.SqlLite:

                    var cmd3 = ((SQLiteConnection)_Connection).CreateCommand();
                    cmd3.CommandType = CommandType.Text;
                    cmd3.Transaction = (SQLiteTransaction)this._Transaction;
                    int k;
                    SQLiteParameter aParam3;
                    if (ParameterTypes != null)
                    {
                        //Create a very simple Sql Command
                        k = 0;
                        //Copy the SQL command to a new string in case we accidentally
                        //overwrite it
                        cmd3.CommandText = SubstituteParameterValues(SqlStatement, ParameterTypes.Length);

                        foreach (DataType O in ParameterTypes)
                        {
                            aParam3 = new SQLiteParameter();
                            aParam3.ParameterName = "@col" + k.ToString();
                            switch (O)
                            {
                                case DataType.sqlBlob:
                                    aParam3.DbType = System.Data.DbType.Binary;
                                    break;
                                case DataType.sqlDate:
                                    aParam3.DbType = System.Data.DbType.DateTime;
                                    break;
                                case DataType.sqlDecimal:
                                    aParam3.DbType = System.Data.DbType.Decimal;
                                    break;
                                case DataType.sqlFloat:
                                    aParam3.DbType = System.Data.DbType.Double;
                                    break;
                                case DataType.sqlInt:
                                    aParam3.DbType = System.Data.DbType.Int32;
                                    break;
                                case DataType.sqlVarchar:
                                    aParam3.DbType = System.Data.DbType.String;
                                    break;
                                case DataType.sqlUnicodeVarchar:
                                    // For SQLite, both varchar kinds map to DbType.String.
                                    aParam3.DbType = System.Data.DbType.String;
                                    break;

                            }
                            cmd3.Parameters.Add(aParam3);
                            k = k + 1;
                        }
                    }
                    else
                    {
                        cmd3.CommandText = SqlStatement;
                    }

                    cmd3.CommandTimeout = this._DefaultCommandTimeout;
                    return cmd3;
                default:
                    return null;
            }

        }


        private string SubstituteParameterValues(string sqlStatement, int numberOfParameters)
        {
            string fixedSql = sqlStatement;
            string placeHolder;
            // Unknown connections fall back to the Oracle colon form.
            switch (TypeOfConnection)
            {
                case ConnectionType.Oracle:
                    placeHolder = ":col";
                    break;
                case ConnectionType.SqlServer:
                    placeHolder = "@col";
                    break;
                case ConnectionType.SqlLite:
                    placeHolder = "@col";
                    break;
                default:
                    placeHolder = ":col";
                    break;
            }

            // Tokens with an index at or above numberOfParameters stay in the text. A token used
            // twice, such as ::COL0, is replaced everywhere, so both occurrences bind to one
            // parameter; ListColumnsInTable relies on this in both halves of its UNION.
            for (int i = numberOfParameters-1; i >=0; i--)
            {
                //Just replace the colXXX with the resoved parameters
                string colNum = i.ToString();
                // The match is case-sensitive, so placeholders must be written in upper case as
                // ::COL. Each replacement keeps the digits that follow, so even where ::COL1 is a
                // prefix of ::COL10, the result is the correct :col10 or @col10.
                fixedSql = fixedSql.Replace("::COL" + colNum, placeHolder + colNum);
            }

            return fixedSql;
        }
        #endregion
    }
}
