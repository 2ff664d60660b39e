/*
 * Runs DataConnection against throwaway SQLite files: opening from prefixed strings and from
 * strings produced by EncryptConnectionString, positional ::COLn parameters, prepared commands and
 * transactions. It also covers table and index management with their typed exceptions, and the
 * helpers that produce dialect-specific SQL. Every test opens its own temp file through Open, so
 * no test sees another's tables.
 */
using System;
using System.Data;
using System.IO;
using System.Linq;
using Xunit;
using ZALLETIA.LocatorHub.Framework.Connectivity;

namespace ZALLETIA.Tests.Connectivity
{
    public class DataConnectionTests
    {
        static DataConnection Open(out string path)
        {
            path = Path.GetTempFileName();
            // The "SQLLITE: " prefix selects the SQLite connection type; the rest is the data
            // source.
            return DataConnection.OpenDatabaseConnection("SQLLITE: data source=" + path);
        }

        static string[] Column(DataTable table)
        {
            // Takes the first column of each row as text; Convert.ToString turns DBNull into an
            // empty string.
            return table.Rows.Cast<DataRow>().Select(r => Convert.ToString(r[0])).ToArray();
        }

        [Fact]
        public void OpensFromPrefixedAndFromObfuscatedConnectionStrings()
        {
            string path;
            using (var conn = Open(out path))
            {
                Assert.Equal(ConnectionType.SqlLite, conn.TypeOfConnection);
                // The table is created before this connection closes, so the second connection can
                // prove it reaches the same file.
                conn.ExecuteNonQuery("CREATE TABLE T (A INTEGER)", null);
            }
            // The string is built from the same prefix and path, at user level.
            string hidden = ObfuscatedConnectionStringHelper.EncryptConnectionString("SQLLITE: data source=" + path, ObfuscateLevel.User);

            // The file path must not appear in plain text in the returned string.
            Assert.DoesNotContain(path, hidden);
            // Finding T through this string shows it still leads to the same file.
            using (var conn = DataConnection.OpenDatabaseConnection(hidden))
                Assert.True(conn.TableExists("T"));
            // An ACCESS prefix gives null here rather than a connection.
            Assert.Null(DataConnection.OpenDatabaseConnection("ACCESS: data source=" + path));
        }

        [Fact]
        public void RunsParameterisedQueriesCommandsAndTransactions()
        {
            string path;
            using (var conn = Open(out path))
            {
                conn.ExecuteNonQuery("CREATE TABLE T (ID INTEGER, NAME VARCHAR(20))", null);
                // ::COL0 and ::COL1 are filled in order from the object array, here ID 1 and NAME
                // "ONE".
                conn.ExecuteNonQuery("INSERT INTO T (ID, NAME) VALUES (::COL0, ::COL1)", new object[] { 1, "ONE" });
                using (var insert = conn.ConstructPreparedCommand("INSERT INTO T (ID, NAME) VALUES (::COL0, ::COL1)", DataType.sqlInt, DataType.sqlVarchar))
                    insert.ExecuteNonQuery(2, null);

                conn.StartTransaction();
                conn.ExecuteNonQuery("INSERT INTO T (ID, NAME) VALUES (::COL0, ::COL1)", new object[] { 3, "THREE" });
                // Row 3 is discarded, so only IDs 1 and 2 remain.
                conn.RollbackTransaction();
                conn.StartTransaction();
                // ID <= 10 matches rows 1 and 2 only, because row 3 was rolled back, giving 2 rows
                // affected.
                Assert.Equal(2, conn.ExecuteNonQueryRowsAffected("UPDATE T SET NAME = ::COL0 WHERE ID <= ::COL1", new object[] { "SET", 10 }));
                conn.CommitTransaction();

                // SQLite returns COUNT(*) as a long, hence 2L.
                Assert.Equal(2L, conn.ExecuteScalar("SELECT COUNT(*) FROM T WHERE NAME = ::COL0", new object[] { "SET" }));
                // The parameters are passed as separate arguments here; 1 < ID < 3 leaves only ID
                // 2.
                Assert.Equal(new[] { "2" }, Column(conn.ExecuteDataTable("SELECT ID FROM T WHERE ID > ::COL0 AND ID < ::COL1", 1, 3)));
                using (IDataReader reader = conn.ExecuteDataReader("SELECT NAME FROM T WHERE ID = ::COL0", new object[] { 1 }))
                {
                    Assert.True(reader.Read());
                    Assert.Equal("SET", reader.GetString(0));
                }
                // No transaction is open at this point; xUnit's Throws requires the exception type
                // to be exactly Exception, not a subclass.
                Assert.Throws<Exception>(() => conn.CommitTransaction());
            }
        }

        [Fact]
        public void CreatesChecksTruncatesAndDropsTablesAndIndexes()
        {
            string path;
            using (var conn = Open(out path))
            {
                var columns = new[] {
                    new DataColumnDefinition(false, "ID", DataType.sqlIdentity, -1, -1, -1, null),
                    new DataColumnDefinition(true, "NAME", DataType.sqlVarchar, 50, -1, -1, null) };
                var index = new IndexDefinition { IndexName = "IX_ADDR_NAME", IndexColumns = new[] { "NAME" } };

                // ID is made the primary key; no further options are given.
                conn.CreateTable("ADDR", columns, new[] { "ID" }, null, null, false);
                conn.CreateIndex(index.IndexName, "ADDR", index.IndexColumns, null);
                // Returns the generated ID: 1 for the first insert and 2 for the second.
                Assert.Equal(1L, conn.ExecuteInsertwithIdentity("ADDR", new[] { "NAME" }, "ID", null, new object[] { "A" }));
                Assert.Equal(2L, conn.ExecuteInsertwithIdentity("ADDR", new[] { "NAME" }, "ID", null, new object[] { "B" }));
                Assert.True(conn.TableExists("ADDR") && conn.IndexExists("IX_ADDR_NAME"));
                // Columns are listed in the order they were defined.
                Assert.Equal(new[] { "ID", "NAME" }, conn.ListColumnsInTable("ADDR"));
                // Creating either object a second time throws a typed exception rather than a
                // plain SQL error.
                Assert.Throws<TableAlreadyExistsException>(() => conn.CreateTable("ADDR", columns, null, null, null, false));
                Assert.Throws<IndexAlreadyExistsException>(() => conn.CreateIndex(index.IndexName, "ADDR", index.IndexColumns, null));

                conn.TruncateTable("ADDR");
                // Truncating keeps the table but removes both rows.
                Assert.Equal(0L, conn.ExecuteScalar("SELECT COUNT(*) FROM ADDR", null));
                conn.DropIndex("IX_ADDR_NAME");
                conn.DropTable("ADDR");
                Assert.False(conn.TableExists("ADDR") || conn.IndexExists("IX_ADDR_NAME"));
                // Dropping objects that are already gone also throws typed exceptions.
                Assert.Throws<TableDoesNotExistException>(() => conn.DropTable("ADDR"));
                Assert.Throws<IndexDoesNotExistException>(() => conn.DropIndex("IX_ADDR_NAME"));
            }
        }

        [Fact]
        public void BuildsDialectSqlThatRunsOnSqlite()
        {
            string path;
            using (var conn = Open(out path))
            {
                conn.ExecuteNonQuery("CREATE TABLE STREET (NAME VARCHAR(20), LEN INTEGER)", null);
                // The null NAME row checks how the helpers handle null: InStr excludes it and
                // IsNull replaces it.
                foreach (var row in new object[][] { new object[] { "HIGH ST", 3 }, new object[] { "HILL RD", 10 }, new object[] { null, 4 }, new object[] { "MILL LANE", 100 } })
                    conn.ExecuteNonQuery("INSERT INTO STREET (NAME, LEN) VALUES (::COL0, ::COL1)", row);

                // Built from the helpers: a two-record limit after SELECT, alias N for S.NAME,
                // alias S for STREET, and an InStr test for the letter L. HIGH ST and the null
                // name fail the test, leaving HILL RD and MILL LANE.
                string select = "SELECT " + conn.MaxRecordClause(2, MaxRecordClausePosition.FollowingSelectStatement) + " " + conn.FieldShortCut("S.NAME", "N")
                    + " FROM " + conn.TableShortCut("STREET", "S") + " WHERE " + conn.FunctionExpansion(FunctionConversion.InStr, "S.NAME", "'L'") + " > 0";
                Assert.Equal(new[] { "HILL RD", "MILL LANE" }, Column(conn.ExecuteDataTable(select + " ORDER BY N")));
                // The same query with the limit clause appended at the end narrows the result to
                // one row, the first by name.
                Assert.Equal(new[] { "HILL RD" }, Column(conn.ExecuteDataTable(select + " ORDER BY N" + conn.MaxRecordClause(1, MaxRecordClausePosition.WhereClause, true))));
                // 'HI%' matches HIGH ST and HILL RD but not MILL LANE.
                Assert.Equal(new[] { "HIGH ST", "HILL RD" }, Column(conn.ExecuteDataTable("SELECT NAME FROM STREET WHERE " + conn.LikeCondition("NAME", "'HI%'") + " ORDER BY NAME")));
                // LEN < 5 keeps HIGH ST (3) and the null row (4); IsNull turns the null into "-",
                // which sorts before "H".
                Assert.Equal(new[] { "-", "HIGH ST" }, Column(conn.ExecuteDataTable("SELECT " + conn.FunctionExpansion(FunctionConversion.IsNull, "NAME", "'-'") + " FROM STREET WHERE LEN < 5 ORDER BY 1")));
                // POWER and SQRT are written directly in the SQL, and the test expects this
                // connection to run them. Squares 9, 16, 100 and 10000 keep LEN in order 3, 4, 10,
                // 100.
                Assert.Equal(new[] { "3", "4", "10", "100" }, Column(conn.ExecuteDataTable("SELECT LEN FROM STREET ORDER BY POWER(LEN, 2)")));
                // Square roots are about 1.73, 2, 3.16 and 10, so only LEN 10 and 100 exceed 2.5.
                Assert.Equal(new[] { "10", "100" }, Column(conn.ExecuteDataTable("SELECT LEN FROM STREET WHERE SQRT(LEN) > ::COL0 ORDER BY SQRT(LEN)", 2.5)));
            }
        }

        [Fact]
        public void ALikeQueryRewrittenForSqliteMatchesOneCharacterWildcards()
        {
            string path;
            using (var conn = Open(out path))
            {
                conn.ExecuteNonQuery("CREATE TABLE STREET_NAMES (STREET_NAME VARCHAR(20))", null);
                foreach (var name in new[] { "HIGH ST", "HILL RD", "MILL LANE" })
                    conn.ExecuteNonQuery("INSERT INTO STREET_NAMES (STREET_NAME) VALUES (::COL0)", new object[] { name });

                // LikeCondition is given a whole SELECT here, not a column and pattern; the query
                // it returns must let '_' match a single character, so '_ILL%' matches HILL RD and
                // MILL LANE but not HIGH ST.
                Assert.Equal(new[] { "HILL RD", "MILL LANE" }, Column(conn.ExecuteDataTable(conn.LikeCondition("SELECT STREET_NAME FROM STREET_NAMES WHERE STREET_NAME LIKE '_ILL%' ORDER BY STREET_NAME"))));
            }
        }
    }
}
