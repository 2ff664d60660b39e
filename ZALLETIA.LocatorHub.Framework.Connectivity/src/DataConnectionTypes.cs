/*
 * Declares the shared vocabulary of the connectivity layer: enums naming column types, database
 * kinds, clause positions and SQL functions, plus the contracts for a database connection and a
 * reusable prepared command. IDataConnection exposes the live ADO.NET connection and transaction
 * alongside schema, DDL and query helpers that take SQL text plus a positional object array of
 * parameter values. It also hands out PreparedCommand objects whose methods take the same kind of
 * array. Several helpers return SQL fragments as strings, which callers splice into larger
 * statements.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Data.OracleClient;
using System.Windows.Forms;
using System.Data.SQLite;

namespace ZALLETIA.LocatorHub.Framework.Connectivity
{
	/// <summary>
	/// Column types used when defining tables and preparing commands; each number is explicit, so
	/// any stored or cast value keeps its meaning if members are reordered.
	/// </summary>
	public enum DataType {
        sqlInt = 0,
        sqlVarchar = 1,
		sqlIdentity = 2,
		sqlBlob = 3,
        sqlDecimal = 4,
        sqlFloat = 5,
        sqlDate = 6,
        sqlUnicodeVarchar = 7
	}

	/// <summary>
	/// The values are explicit and not in declaration order (SqlLite is 3 though listed last), so a
	/// cast from an integer goes by these numbers, not by position. PreparedCommand has branches
	/// only for Oracle and SqlServer.
	/// </summary>
	public enum ConnectionType {
		Unknown = 0,
		Oracle = 1,
		SqlServer = 2,
        BDSODBC = 4, ESRIAccessGeoDatabase = 5, LocatorHubWebService = 6,
        SqlLite = 3
	};

	[Flags]
	public enum ConnectionOpenDatabaseTypes{
		Oracle = 0,
		SqlServer = 1,
        SqlLite = 2
	}

	/// <summary>
	/// Query methods here pair SQL text with an object array of parameter values, and the Inner
	/// properties give the underlying ADO.NET connection and transaction.
	/// </summary>
	public interface IDataConnection
    {
        int DefaultCommandTimeout { get; set; }

        ConnectionType TypeOfConnection { get; }
        IDbConnection InnerConnection { get; }
        /// <summary>
        /// PreparedCommand copies this onto its command before every execution, so a command built
        /// earlier runs inside whatever transaction this returns at the time of the call, or
        /// outside any if it is null.
        /// </summary>
        IDbTransaction InnerTransaction { get; }

        TableSchema ExtractTableSchema(string TableName);
        bool IndexExists(string IndexName);
        void StartTransaction();
        void CommitTransaction();
        void RollbackTransaction();
        /// <summary>
        /// Returns SQL text limiting the row count to numRecords, shaped for one of the two
        /// placements in MaxRecordClausePosition.
        /// </summary>
        string MaxRecordClause(long numRecords, MaxRecordClausePosition inPosition, bool bIncludeAnd);
        void TruncateTable(string TableName);
        string[] ListTablesLike(string LikeThis);
        string[] ListTables();
        string[] ListViews();
        string[] ListColumnsInTable(string TableName);
        string[] ListAllTablesUserHasAccessTo();
        string[] ListAllViewsUserHasAccessTo();
        string[] ListTableSpaces();
        string IndexGetTablespace(string indexName);
        string TableGetTablespace(string tableName);
        void DropIndex(string IndexName);
        void CreateIndex(string indexName, string tableName, string[] dataColumns, string indexTablespace);
        void CreateIndex(string indexName, string tableName, string[] dataColumns, string indexTablespace, bool FullyFilled);
        void AddPrimaryKeyConstraint(string tableName, string[] primaryKeys, string primaryKeyIndexName);
        void CreateTable(string tableName, DataColumnDefinition[] dataColumns, string[] primaryKeys, string primaryKeyIndexName, string dataTablespace, bool indexOrganised);
        void CreateTable(string tableName, DataColumnDefinition[] dataColumns, string[] primaryKeys, string primaryKeyIndexName, string dataTablespace, bool indexOrganised, bool FullyFilled);
        string SqlStringExpression(string inText);
        void ExecuteNonQuery(string SqlStatement, object[] Parameters);
        string LikeCondition(string columnName, string queryString);
        string LikeCondition(string columnName, string queryString, bool createAdditionalLimitingQueries);
        string LikeCondition(string existingQuery);
        void DropTable(string TableName);
        int ExecuteNonQueryRowsAffected(string SqlStatement, object[] Parameters);
        void ExecuteInsert(string TableName, string[] Columns, object[] values);
        string DateClause(DateTime inDate);
        object ExecuteScalar(string SqlStatement, object[] Parameters);
        string FieldShortCut(string inFieldName, string inAbbrev);
        string TableShortCut(string inTableName, string inAbbrev);
        bool RecordExists(string TableName, string WhereClause, object[] Parameters);
        bool TableExists(string TableName);
        IDataReader ExecuteDataReader(string SqlStatement, object[] Parameters);
        byte[] ExecuteReadLob(string SqlStatement, object[] Parameters);
        DataSet ExecuteDataSet(string SqlStatement, object[] Parameters);
        DataTable ExecuteDataTable(string SqlStatement, object[] Parameters);
        /// <summary>
        /// A sequence name is taken as well as the identity column; PreparedCommand's Oracle path
        /// gets its new key by reading NEXTVAL from such a sequence before inserting.
        /// </summary>
        long ExecuteInsertwithIdentity(string TableName, string[] Columns, string IdentityColumnName, string IdentitySequenceName, object[] values);
        void ExecuteInsertWithIdentityNoReturnValue(string TableName, string[] Columns, string IdentityColumnName, string IdentitySequenceName, object[] values);
        long NextSequenceValue(string SequenceName);
        void CreateSequence(string inSequenceName, long inSeedNumber);
        bool SequenceExists(string SequenceName);
        void DropSequence(string SequenceName);
        /// <summary>
        /// fieldTypes lists one DataType per parameter, in the order of the value arrays later
        /// passed to the PreparedCommand, because values are assigned to parameters by index.
        /// </summary>
        PreparedCommand ConstructPreparedCommand(string inSql, DataType[] fieldTypes);
        PreparedCommand ConstructPreparedCommandForInsertWithIdentity(string TableName, string[] Columns, string IdentityColumnName, string IdentitySequenceName, DataType[] fieldTypes);
        PreparedCommand ConstructPreparedCommandForInsertWithIdentityNoReturnValue(string tableName, string[] columns, string identityColumnName, string identitySequenceName, DataType[] dataTypes);
        string FunctionName(FunctionConversion inFunction);
        string FunctionExpansion(FunctionConversion inFunction, string[] FunctionArguments);
        string IsNotNullOrEmptyStringClause(string FieldName);
        string SubstituteWildcards(string Text);
        bool PrimaryKeyExists(string IndexName);
        DataType? TableColumnType(string TableName, string ColumnName);
        void DropTableWithIdentityColumn(string TableName, string IdentitySequenceName, string IdentityColumnName);
    }

    /// <summary>
    /// Built once and run many times with new parameter values; in PreparedCommand, Prepare has an
    /// effect only on Oracle connections.
    /// </summary>
    public interface IPreparedCommand
    {
        IDataReader ExecuteDataReader(object[] Parameters);
        DataSet ExecuteDataSet(object[] Parameters);
        DataTable ExecuteDataTable(object[] Parameters);
        long ExecuteInsertReturnIdentity(object[] Parameters);
        void ExecuteNonQuery(object[] Parameters);
        void Prepare();
    }

    public enum ObfuscateLevel
    {
        None,
        Basic,
        User,
        Machine
    }

    public enum MaxRecordClausePosition
    {
        FollowingSelectStatement = 0,
        WhereClause = 1
    }

    public enum FunctionConversion
    {
        Length = 0,
        InStr = 1,
        IsNull = 2,
        Upper = 3,
        Lower = 4,
        BitAnd = 5
    }
}
