/*
 * Streams rows from a select on one connection into inserts on another, in several forms:
 * fuzzy-text reference records, generic column lists with or without an identity column, a path
 * with no transaction handling, and a path that spreads rows over numbered partition tables
 * created on demand. The transactional loaders share one pattern. Each starts a transaction,
 * inserts row by row, and commits and restarts once a counter reaches transactionCommitSize. Each
 * reports progress every 1000 rows, and on cancellation breaks out and rolls back only the
 * uncommitted tail. Two virtual hooks let derived classes supply alternative descriptions and
 * rewrite a row's values before insert. Static helpers maintain a one-row registration table
 * holding a dataset's id and dates, and private helpers find or strip house-number-like words at
 * the ends of text.
 */
using System;
using System.Collections.Generic;
using System.Data;

using ZALLETIA.LocatorHub.DataManipulation;
using ZALLETIA.LocatorHub.Client.Configuration;
using ZALLETIA.LocatorHub.Framework.Connectivity;
using ZALLETIA.LocatorHub.Framework.Text;

namespace ZALLETIA.LocatorHub.Kernal
{
    public abstract class DataManipulationPlugInBase : DataManipulationPlugIn
    {
        #region Constructors
        /// <summary>
        /// Passes both arguments straight to DataManipulationPlugIn; this class declares no fields
        /// of its own.
        /// </summary>
        public DataManipulationPlugInBase(PlugInProperties inProperties, FrameworkNotification inNotify)
            : base(inProperties, inNotify)
        {
        }
        #endregion

        #region Document Support
        /// <summary>
        /// Reads id, text and bintype rows from the select and expands each text into alternative
        /// descriptions, then fuzzy variations. It inserts one destination row per non-empty
        /// variation. The returned count is initialCount plus every row read, including rows
        /// skipped because their text is DBNull, so a caller can chain calls by passing the result
        /// back in as initialCount.
        /// </summary>
        public int BuildFieldFuzzyReferenceRecords(DataConnection inConn, DataConnection inReadConn, string selectStatement, object[] inArgs, string inDestTableName, int transactionCommitSize, int initialCount, DataManipulationTask inTask, string inContext)
        {
            //---------------------------------------------------------
            // Documents are: ID, RID, CLEAN_TEXT, MDX_TEXT, BINTYPE
            // RID is positive for the first variation of a description
            //  and negative for the further fuzzy variations.
            //---------------------------------------------------------

            //-(1) Get the records
            int taskRunningCount = initialCount;
            // Counts inserted variations, not source rows. The commit check runs once per source
            // row, so a batch can exceed transactionCommitSize by up to one row's worth of
            // variations.
            int transactionRecordCount = 0;
            long indexToLocatorRef = 0;
            // RID numbering restarts at 1 for each source row and advances on every insert across
            // all of that row's alternatives. Example: alternatives with 3 and 2 non-empty
            // variations give RIDs 1, -2, -3, 4, -5.
            int exactMain = 0;
            // Position within the current alternative's variations; only position 0 keeps the RID
            // positive.
            int fuzzLevel = 0;
            string cleanForm = "";
            int bintype = 0;
            List<string> alternativeDescs;
            List<string> fuzzyValues;

            // Transactions are opened and committed on inConn only; inReadConn is used solely to
            // stream the source rows.
            inConn.StartTransaction();
            using (PreparedCommand insertCommand = inConn.ConstructPreparedCommand(
                            "INSERT INTO " + inDestTableName + " (ID, RID, CLEAN_TEXT, MDX_TEXT, BINTYPE) VALUES (::COL0, ::COL1, ::COL2, ::COL3, ::COL4)", DataType.sqlInt, DataType.sqlInt, DataType.sqlVarchar, DataType.sqlVarchar, DataType.sqlInt
                                                                   ))
            {
                using (IDataReader reader = inReadConn.ExecuteDataReader(selectStatement, inArgs))
                {
                    while (reader.Read())
                    {
                        taskRunningCount++;
                        // A row whose description is DBNull inserts nothing but still counts
                        // toward taskRunningCount and goes through the commit, progress and
                        // cancellation checks below.
                        if (!reader.IsDBNull(1))
                        {
                            // Columns are read by position: 0 is the reference id, 1 the text and
                            // 2 the bintype, so the select must return them in that order.
                            indexToLocatorRef = Convert.ToInt64(reader.GetValue(0));
                            alternativeDescs = GenerateCustomAlternativeDescriptions((string)reader.GetValue(1), inContext);
                            bintype = Convert.ToInt32(reader.GetValue(2));
                            exactMain = 1;

                            //-loop for each alternative description
                            foreach (string sV in alternativeDescs)
                            {
                                // This cleaned form becomes CLEAN_TEXT for every variation of the
                                // alternative. An alternative whose cleaned form is empty is
                                // skipped entirely and consumes no RID.
                                cleanForm = TextAlgorithm.CleanForm(sV);
                                if (!string.IsNullOrEmpty(cleanForm))
                                {
                                    // Variations are generated from the raw alternative sV, not
                                    // from cleanForm.
                                    fuzzyValues = TextAlgorithm.GetFuzzyVariations(sV);
                                    fuzzLevel = 0;

                                    foreach (string fV in fuzzyValues)
                                    {
                                        if (!string.IsNullOrEmpty(fV))
                                        {
                                            transactionRecordCount++;
                                            insertCommand.ExecuteNonQuery(indexToLocatorRef, (fuzzLevel == 0 ? exactMain : exactMain * -1), cleanForm, fV, bintype);
                                            fuzzLevel++;
                                            exactMain++;
                                        }
                                    }
                                }
                            }
                        }
                        //-Commit every "transactionCommitSize" processed
                        if (transactionRecordCount >= transactionCommitSize)
                        {
                            // Commits and reopens at once so later inserts still run inside a
                            // transaction. A transactionCommitSize of zero or less commits after
                            // every source row.
                            transactionRecordCount = 0;
                            inConn.CommitTransaction();
                            inConn.StartTransaction();
                        }

                        // The test uses the running total including initialCount, so a run
                        // starting at 500 reports at 1000, 2000 and so on.
                        if (inTask != null && taskRunningCount % 1000 == 0)
                        {
                            RaiseDataManipulationTaskProgress(inTask, taskRunningCount, -1);
                        }

                        // Checked only after the current row is fully written, so a cancelled run
                        // has still inserted the row it was on.
                        if (HasBeenCancelled)
                            break;
                    }
                }
            }
            // Rollback undoes only inserts since the last batch commit; batches committed earlier
            // stay in the destination table.
            if (!HasBeenCancelled)
            {
                inConn.CommitTransaction();
            }
            else
            {
                inConn.RollbackTransaction();
            }
            return taskRunningCount;
        }
        #endregion

        /// <summary>
        /// Generate the custom alternative descriptions, based on the context.
        /// 
        /// If this method is not overridden, then we just return back the single 'inText' (as a
        /// List of strings with just one value in it.
        /// </summary>
        /// <param name="inText"></param>
        /// <param name="inContextName"></param>
        /// <returns></returns>
        protected virtual List<string> GenerateCustomAlternativeDescriptions(string inText, string inContextName)
        {
            // With a one-element list, each row yields a single alternative, so only the first
            // variation of a row is positive (RID 1) and the rest are negative.
            return new List<string>( new string[] { inText });
        }

        #region Conventional Data Sourcing Support

        /// <summary>
        /// Uses the same batching, progress and cancellation pattern as LoadDataBySelect. The
        /// difference is that the connection builds the insert command from destinationColumns,
        /// identityColumnName, identitySequenceName and fieldTypes.
        /// </summary>
        public int LoadDataBySelectWithIdentity(DataConnection inConn, DataConnection inReadConn, string selectStatement, object[] inArgs, string destinationTableName, string[] destinationColumns, string identityColumnName, string identitySequenceName, int transactionCommitSize, int initialCount, DataType[] fieldTypes, DataManipulationTask inTask, string inContext)
        {
            int taskRunningCount = initialCount;
            int transactionRecordCount = 0;

            inConn.StartTransaction();

            using (PreparedCommand insertCommand = inConn.ConstructPreparedCommandForInsertWithIdentityNoReturnValue
                       (destinationTableName,
                       destinationColumns,
                       identityColumnName,
                       identitySequenceName,
                       fieldTypes
                       ))
            {
                using (IDataReader reader = inReadConn.ExecuteDataReader(selectStatement, inArgs))
                {
                    //-Read each record from the reader
                    while (reader.Read())
                    {
                        taskRunningCount++;
                        // The counter tracks source rows, each producing exactly one insert, so
                        // with a positive size every batch holds exactly transactionCommitSize
                        // rows.
                        transactionRecordCount++;

                        //-Read each value from the record into the record values array;
                        List<object> values = new List<object>();

                        // Every reader column is copied in select order into a list built fresh
                        // for this row. The hook may change that list in place before its
                        // contents, by position, become the insert arguments.
                        for (int i = 0; i < reader.FieldCount; i++)
                        {
                            values.Add(reader.GetValue(i));
                        }

                        //-Give the abilty for derived classes to adjust the data before inserting
                        InterceptValuesBeforeInsert(values, inContext);

                        //-Execute the command
                        insertCommand.ExecuteNonQuery(values.ToArray());

                        //-Commit every "transactionCommitSize" processed
                        if (transactionRecordCount >= transactionCommitSize)
                        {
                            transactionRecordCount = 0;
                            inConn.CommitTransaction();
                            inConn.StartTransaction();
                        }
                        //-Raise task event

                        if (inTask != null && taskRunningCount % 1000 == 0)
                        {
                            RaiseDataManipulationTaskProgress(inTask, taskRunningCount, -1);
                        }

                        if (HasBeenCancelled)
                            break;
                    }
                }
            }
            if (!HasBeenCancelled)
            {
                inConn.CommitTransaction();
            }
            else
            {
                inConn.RollbackTransaction();
            }
            return taskRunningCount;
        }

        /// <summary>
        /// Builds a positional INSERT over destinationColumns, then streams the select into it in
        /// batches. Example: columns {A, B} into T give INSERT INTO T(A,B) VALUES (::COL0,::COL1),
        /// and the placeholders are bound in order to the row's values and typed by fieldTypes.
        /// </summary>
        public int LoadDataBySelect(DataConnection inConn, DataConnection inReadConn, string selectStatement, object[] inArgs, string destinationTableName, string[] destinationColumns, int transactionCommitSize, int initialCount, DataType[] fieldTypes, DataManipulationTask inTask, string inContext)
        {
            int taskRunningCount = initialCount;
            int transactionRecordCount = 0;
            string columns = "";
            string values = "";
            string insertSql = "";
            int valueNameCount = 0;

            //-Construct the command
            inConn.StartTransaction();

            // Both strings grow in step, so placeholder n always pairs with destinationColumns[n].
            foreach (string column in destinationColumns)
            {
                if (!string.IsNullOrEmpty(columns))
                    columns += ",";

                if (!string.IsNullOrEmpty(values))
                    values += ",";

                values += "::COL" + valueNameCount.ToString();
                columns += column;
                valueNameCount++;
            }
            insertSql = "INSERT INTO " + destinationTableName + "(" + columns + ") VALUES (" + values + ")";
            using (PreparedCommand insertCommand = inConn.ConstructPreparedCommand
                   (insertSql,
                    fieldTypes))
            {
                using (IDataReader reader = inReadConn.ExecuteDataReader(selectStatement, inArgs))
                {
                    //-Read each record from the reader
                    while (reader.Read())
                    {
                        taskRunningCount++;
                        // One insert per row, so batches are counted in rows exactly as in
                        // LoadDataBySelectWithIdentity.
                        transactionRecordCount++;

                        //-Read each value from the record into the record values array;
                        List<object> recordValues = new List<object>();

                        for (int i = 0; i < reader.FieldCount; i++)
                        {
                            recordValues.Add(reader.GetValue(i));
                        }

                        //-Give the abilty for derived classes to adjust the data before inserting
                        InterceptValuesBeforeInsert(recordValues, inContext);

                        //-Execute the command
                        try
                        {
                            insertCommand.ExecuteNonQuery(recordValues.ToArray());
                        }
                        catch (Exception)
                        {
                            throw;
                        }

                        //-Commit every "transactionCommitSize" processed
                        if (transactionRecordCount >= transactionCommitSize)
                        {
                            transactionRecordCount = 0;
                            inConn.CommitTransaction();
                            inConn.StartTransaction();
                        }
                        //-Raise task event

                        if (inTask != null && taskRunningCount % 1000 == 0)
                        {
                            RaiseDataManipulationTaskProgress(inTask, taskRunningCount, -1);
                        }

                        if (HasBeenCancelled)
                            break;
                    }
                }
            }
            if (!HasBeenCancelled)
            {
                inConn.CommitTransaction();
            }
            else
            {
                inConn.RollbackTransaction();
            }
            return taskRunningCount;
        }

        /// <summary>
        /// Builds the SQL and handles rows as LoadDataBySelect does, but makes no StartTransaction,
        /// CommitTransaction or RollbackTransaction calls. The inserts therefore run under whatever
        /// transaction state inConn already has, and cancelling only stops reading; this method
        /// undoes nothing already written.
        /// </summary>
        public int LoadDataBySelectNoTransaction(DataConnection inConn, DataConnection inReadConn, string selectStatement, object[] inArgs, string destinationTableName, string[] destinationColumns, int initialCount, DataType[] fieldTypes, DataManipulationTask inTask, string inContext)
        {
            int taskRunningCount = initialCount;

            string columns = "";
            string values = "";
            string insertSql = "";
            int valueNameCount = 0;

            //-Construct the command
            foreach (string column in destinationColumns)
            {
                if (!string.IsNullOrEmpty(columns))
                    columns += ",";

                if (!string.IsNullOrEmpty(values))
                    values += ",";

                values += "::COL" + valueNameCount.ToString();
                columns += column;
                valueNameCount++;
            }
            insertSql = "INSERT INTO " + destinationTableName + "(" + columns + ") VALUES (" + values + ")";
            using (PreparedCommand insertCommand = inConn.ConstructPreparedCommand
                   (insertSql,
                    fieldTypes))
            {
                using (IDataReader reader = inReadConn.ExecuteDataReader(selectStatement, inArgs))
                {
                    //-Read each record from the reader
                    while (reader.Read())
                    {
                        taskRunningCount++;

                        //-Read each value from the record into the record values array;
                        List<object> recordValues = new List<object>();

                        for (int i = 0; i < reader.FieldCount; i++)
                        {
                            recordValues.Add(reader.GetValue(i));
                        }

                        //-Give the abilty for derived classes to adjust the data before inserting
                        InterceptValuesBeforeInsert(recordValues, inContext);

                        //-Execute the command
                        insertCommand.ExecuteNonQuery(recordValues.ToArray());

                        //-Raise task event
                        if (inTask != null && taskRunningCount % 1000 == 0)
                        {
                            RaiseDataManipulationTaskProgress(inTask, taskRunningCount, -1);
                        }

                        if (HasBeenCancelled)
                            break;
                    }
                }
            }
            return taskRunningCount;
        }

        /// <summary>
        /// Override to perform additional actions to the inserted values.
        /// Changes to the 'ValuesBeforeInsert' list will be applied to all records as they
        /// are inserted.
        /// </summary>
        /// <param name="ValuesBeforeInsert"></param>
        /// <param name="inContextName"></param>
        protected virtual void InterceptValuesBeforeInsert(List<object> ValuesBeforeInsert, string inContextName)
        {
        }

        /// <summary>
        /// Matching is a case-insensitive prefix test, so the base name itself and any table whose
        /// name merely starts with it are dropped. Example: prefix ADDR matches ADDR, ADDR1 and
        /// ADDRESSES. The table list is read once before any drop.
        /// </summary>
        public void DropPartitionTables(string inTableName, DataConnection inConn)
        {
            //-Look for tables in string matching out partition pattern and remove
            List<string> tables = new List<string>(inConn.ListTables());

            foreach (string tableName in tables)
            {
                if (tableName.ToUpper().StartsWith(inTableName.ToUpper()))
                {
                    inConn.DropTable(tableName);
                }
            }
        }

        /// <summary>
        /// Uses the same case-insensitive prefix match as DropPartitionTables and issues an ANALYZE
        /// TABLE ... COMPUTE STATISTICS statement for each match, so the connection must accept
        /// that syntax.
        /// </summary>
        public void BuildStatisticsOnPartitionTables(string inTableName, DataConnection inConn)
        {
            //-Look for tables in string matching out partition pattern and analyse
            List<string> tables = new List<string>(inConn.ListTables());

            foreach (string tableName in tables)
            {
                if (tableName.ToUpper().StartsWith(inTableName.ToUpper()))
                {
                    inConn.ExecuteNonQuery("ANALYZE TABLE " + tableName + " COMPUTE STATISTICS", null);
                }
            }
        }

        /// <summary>
        /// Routes each source row to a table named destinationTableName followed by a partition
        /// number. A missing partition table is created on first use from the definition, key,
        /// tablespace and organisation arguments. Unlike the other loaders there is no prepared
        /// command: the INSERT text is rebuilt for each row and run through inConn.ExecuteNonQuery
        /// with the row's values.
        /// </summary>
        public int LoadDataBySelectIntoPartitions(DataConnection inConn, DataConnection inReadConn, string selectStatement, object[] inArgs, string destinationTableName, string[] destinationColumns, int transactionCommitSize, int initialCount, DataType[] fieldTypes, DataManipulationTask inTask, string inContext, string inPartitionColumn, int inPartitionSize, DataColumnDefinition[] inPartitionTableDefinition, string[] inPartitionTablePrimaryKeys, string inPartititionTablePrimaryKeyName, string inPartitionTableDataTablespace, bool inPartitionIndexOrganised, bool FullyFilled)
        {
            int taskRunningCount = initialCount;
            int transactionRecordCount = 0;
            string columns = "";
            string values = "";
            string insertSql = "";
            int valueNameCount = 0;


            //-Look for pre-existing tables
            
            List<string> partitionsInConn = new List<string>(inConn.ListTables());

            //-Construct the command
            inConn.StartTransaction();

            foreach (string column in destinationColumns)
            {
                if (!string.IsNullOrEmpty(columns))
                    columns += ",";

                if (!string.IsNullOrEmpty(values))
                    values += ",";

                values += "::COL" + valueNameCount.ToString();
                columns += column;
                valueNameCount++;
            }
            //-DO it by the select method, and not by preload
            using (IDataReader reader = inReadConn.ExecuteDataReader(selectStatement, inArgs))
            {
                //-Read each record from the reader
                while (reader.Read())
                {
                    taskRunningCount++;
                    transactionRecordCount++;

                    //-Read each value from the record into the record values array;
                    List<object> recordValues = new List<object>();

                    // Values are copied for the insert, but the partition number below comes
                    // straight from reader[inPartitionColumn], so the hook cannot move a row. It
                    // is ceiling(value / inPartitionSize): with size 1000, values 1 to 1000 go to
                    // partition 1, 1001 to 2, and 0 to 0. A DBNull partition value or a size of
                    // zero makes the conversion throw.
                    for (int i = 0; i < reader.FieldCount; i++)
                    {
                        recordValues.Add(reader.GetValue(i));
                    }

                    //-Give the abilty for derived classes to adjust the data before inserting
                    InterceptValuesBeforeInsert(recordValues, inContext);

                    //-What partition do these values go in
                    int partition = Convert.ToInt32(Math.Ceiling(Convert.ToDouble(reader[inPartitionColumn]) / inPartitionSize ));
                    

                    //-Check if the table is created
                    if (!partitionsInConn.Contains(destinationTableName + partition.ToString()))
                    {
                        //-Commit, we'll do everything with the same data in the same connection
                        transactionRecordCount = 0;
                        // The open batch is committed and the counter reset before CreateTable, so
                        // a later rollback on cancellation cannot reach rows inserted before the
                        // new table appeared.
                        inConn.CommitTransaction();

                        //-Create
                        inConn.CreateTable(destinationTableName + partition.ToString(), inPartitionTableDefinition, inPartitionTablePrimaryKeys, inPartititionTablePrimaryKeyName, inPartitionTableDataTablespace, inPartitionIndexOrganised, FullyFilled);
                        // The cache holds names as ListTables reported them and is checked by
                        // exact, case-sensitive match. Adding the new name here stops the same
                        // partition being created twice in one run.
                        partitionsInConn.Add(destinationTableName + partition.ToString());
                        
                        //-Start transaction again
                        inConn.StartTransaction();
                    }

                    //-Construct SQL
                    insertSql = "INSERT INTO " + destinationTableName + partition.ToString() + "(" + columns + ") VALUES (" + values + ")";

                    //-Execute command
                    inConn.ExecuteNonQuery(insertSql, recordValues.ToArray());

                    //-Commit every "transactionCommitSize" processed
                    if (transactionRecordCount >= transactionCommitSize)
                    {
                        transactionRecordCount = 0;
                        inConn.CommitTransaction();
                        inConn.StartTransaction();
                    }
                    //-Raise task event

                    if (inTask != null && taskRunningCount % 1000 == 0)
                    {
                        RaiseDataManipulationTaskProgress(inTask, taskRunningCount, -1);
                    }

                    if (HasBeenCancelled)
                        break;
                }
            }
            
            // Partition tables created during the run remain after a cancel-triggered rollback;
            // only rows since the last commit are undone.
            if (!HasBeenCancelled)
            {
                inConn.CommitTransaction();
            }
            else
            {
                inConn.RollbackTransaction();
            }
            return taskRunningCount;
        }

        #endregion

        /// <summary>
        /// Generate a number pattern string for spatial use
        /// </summary>
        /// <param name="inFieldValues"></param>
        /// <returns></returns>
        public string BuildNumberPattern(object[] inFieldValues)
        {
            // Each field appends its numbers and then a ",:" terminator, so positions stay aligned
            // even for DBNull or empty fields. Example: a field whose cleaned words are 12A HIGH
            // ST, followed by a DBNull field, gives ",12A,12" then ",:" twice, producing
            // ",12A,12,:,:".
            string sPattern = "";
            string value;
            List<string> numbers;
            bool hasValues = false;

            foreach(object valueAsObject in inFieldValues)
            {
                if (valueAsObject != DBNull.Value)
                {
                    value = valueAsObject.ToString();
                    if (!string.IsNullOrEmpty(value))
                    {
                        numbers = ExtractNumbers(value);
                        foreach (string s in numbers)
                        {
                            hasValues = true;
                            // A token ending in a digit is emitted once, as ",12,". A token ending
                            // in any other character is emitted with its last character dropped as
                            // well, as ",12A,12". The token is never empty, because
                            // IsHouseNumberStyle rejects empty words.
                            if (Char.IsDigit(s[s.Length - 1]))
                            {
                                sPattern += "," + s + ",";
                            }
                            else
                            {
                                sPattern += "," + s + ","+s.Substring(0,s.Length-1);
                            }
                        }
                    }
                }
                sPattern += ",:";
            }
            // If no field yields any number the result is empty, rather than a run of ",:"
            // terminators.
            if (!hasValues)
                return "";
            
            return sPattern;

        }

        /// <summary>
        /// Extracts the numbers from the beginning and end of the input string.
        /// </summary>
        /// <param name="inText"></param>
        /// <returns></returns>
        private List<string> ExtractNumbers(string inText)
        {
            // Works on the cleaned, upper-cased text split on single spaces. An empty token from
            // doubled spaces fails IsHouseNumberStyle and ends a scan.
            inText = TextAlgorithm.CleanForm(inText).ToUpper();
            string[] arr = inText.Split(' ');
            List<int> processed = new List<int>();
            List<string> nums = new List<string>();

            //-Capture house number likes from the front
            for (int i = 0; i <= arr.Length - 1; i++)
            {
                if (!IsHouseNumberStyle(arr[i]))
                {
                    break;
                }
                processed.Add(i);
                nums.Add(arr[i]);
            }


            // The backward scan stops at a token the forward scan already took, so all-number text
            // is not collected twice. Example: 10 20 HIGH 5 6 yields 10, 20, 6, 5, with trailing
            // numbers in reverse order.
            for (int i = (arr.Length - 1); i >= 0; i--)
            {
                if (!IsHouseNumberStyle(arr[i]))
                {
                    break;
                }
                if (processed.Contains(i))
                    break;
                processed.Add(i);
                nums.Add(arr[i]);
            }

            
            return nums;
        }

        /// <summary>
        /// Returns the cleaned, upper-cased text with leading and trailing house-number-style words
        /// removed and the rest joined by single spaces. Example: a value whose cleaned words are
        /// 12 HIGH ST 4A becomes HIGH ST. It returns DBNull for DBNull or empty input, or when
        /// nothing is left.
        /// </summary>
        protected object RemoveNumberPrefixAndPostfix(object value)
        {
            if (value == DBNull.Value)
                return DBNull.Value;
            if (string.IsNullOrEmpty(value.ToString()))
                return DBNull.Value;

            string inText=value.ToString();

            //-Removes the numbers from the beginning and end of the input string.
            inText = TextAlgorithm.CleanForm(inText).ToUpper();
            string[] arr = inText.Split(' ');

            //-Capture house number likes from the front
            for (int i = 0; i <= arr.Length - 1; i++)
            {
                if (!IsHouseNumberStyle(arr[i]))
                {
                    break;
                }
                arr[i] = "";
            }


            // Any word already blanked by the forward scan is not house-number style, so this scan
            // stops there; text made only of numbers ends fully blanked and returns DBNull.
            for (int i = (arr.Length - 1); i >= 0; i--)
            {
                if (!IsHouseNumberStyle(arr[i]))
                {
                    break;
                }
                arr[i] = "";
            }

            string s = "";
            for (int i = 0; i <= arr.Length - 1; i++)
            {
                if (!string.IsNullOrEmpty(arr[i]))
                {
                    if (!string.IsNullOrEmpty(s))
                        s += " ";
                    s += arr[i];
                }
            }
            if (string.IsNullOrEmpty(s))
                return DBNull.Value;
            return s;
        }

        /// <summary>
        /// True when every character is a digit except possibly the last, provided a
        /// single-character word is a digit. Examples: 12, 12A and 7- pass; A, 1A2 and A1 fail.
        /// </summary>
        private bool IsHouseNumberStyle(string theword)
        {
            if (string.IsNullOrEmpty(theword))
                return false;

            for (int i = 0; i <= theword.Length - 1; i++)
            {
                if (!Char.IsDigit(theword[i]))
                {
                    if (i != theword.Length - 1)
                        return false;
                }
            }
            // Needed because the loop lets the last position be a non-digit, and for a
            // one-character word that is the whole word.
            if (theword.Length == 1)
            {
                if (!Char.IsDigit(theword[0]))
                    return false;
            }
            return true;
        }

        /// <summary>
        /// Keeps tableName as a one-row registration record for a dataset. If the table has at
        /// least one row and both GAZ_ID and CREATED_DATE columns, the first row's id and creation
        /// date are reused; otherwise the table is created, after a drop if present, and a new GUID
        /// and the current time are used. All rows are then deleted and one row written with
        /// LAST_MODIFIED_DATE set to now.
        /// </summary>
        public static void CreateAndUpdateTableRegistrationEntry(DataConnection dataConnection, string tableName, string dataSetName, string description, string tableSpaceName)
        {
            DateTime createdDate = DateTime.Now;
            string gazId = "";
            string sql = "";
            DataTable dt;

            //-Generate a gazId
            Guid gId = Guid.NewGuid();
            // Used only when no reusable existing row supplies an id; Guid.ToString gives the
            // 36-character hyphenated form, which fits the 100-character GAZ_ID column.
            gazId = gId.ToString();

            if (dataConnection.TableExists(tableName))
            {
                // Reads the whole table but uses only the first row; any further rows are lost at
                // the DELETE below.
                dt = dataConnection.ExecuteDataTable("SELECT * FROM " + tableName, null);
                if (dt.Rows.Count > 0)
                {
                    if (!dt.Columns.Contains("GAZ_ID") || !dt.Columns.Contains("CREATED_DATE"))
                    {
                        //-Not in the format we were expection, so drop and recreate
                        DropRegistrationTable(dataConnection, tableName);
                        CreateRegistrationTableForDataSet(dataConnection, tableName, tableSpaceName);
                    }
                    else
                    {
                        gazId = dt.Rows[0]["GAZ_ID"].ToString();
                        createdDate = Convert.ToDateTime(dt.Rows[0]["CREATED_DATE"]);
                    }
                }
                else
                {
                    //-No entry present, so drop and recreate
                    DropRegistrationTable(dataConnection, tableName);
                    CreateRegistrationTableForDataSet(dataConnection, tableName, tableSpaceName);
                }
            }
            else
            {
                CreateRegistrationTableForDataSet(dataConnection, tableName, tableSpaceName);
            }

            dataConnection.ExecuteNonQuery("DELETE FROM " + tableName, null);
            sql = "INSERT INTO " + tableName + " (CREATED_DATE, GAZ_NAME, GAZ_DESCRIPTION, GAZ_ID, LAST_MODIFIED_DATE) VALUES (::COL0, ::COL1, ::COL2, ::COL3, ::COL4)";
            dataConnection.ExecuteNonQuery(sql, new object[] { createdDate, dataSetName, description, gazId, DateTime.Now });            

        }

        /// <summary>
        /// Returns the first row's GAZ_ID, or an empty string when the table is missing, has no
        /// rows, or lacks either GAZ_ID or CREATED_DATE. This is the same test
        /// CreateAndUpdateTableRegistrationEntry uses to decide whether a row is reusable.
        /// </summary>
        public static string GetRegistrationGazId(DataConnection dataConnection, string tableName)
        {
            DataTable dt;

            if (dataConnection.TableExists(tableName))
            {
                dt = dataConnection.ExecuteDataTable("SELECT * FROM " + tableName, null);
                if (dt.Rows.Count > 0)
                {
                    if (!dt.Columns.Contains("GAZ_ID") || !dt.Columns.Contains("CREATED_DATE"))
                    {
                        return "";
                    }
                    return dt.Rows[0]["GAZ_ID"].ToString();
                    
                }
                else
                {
                    return "";
                }
            }
            else
            {
                return "";
            }
        }

        /// <summary>
        /// Does nothing if the table exists, so an existing layout is never altered. Otherwise it
        /// creates the five registration columns under the upper-cased name, with GAZ_ID as primary
        /// key, an empty key name and the given tablespace.
        /// </summary>
        public static void CreateRegistrationTableForDataSet(DataConnection dataConnection, string tableName, string tableSpaceName)
        {
            if (!dataConnection.TableExists(tableName))
            {
                DataColumnDefinition[] columnDefinitions = new DataColumnDefinition[]{new DataColumnDefinition(false, "CREATED_DATE", DataType.sqlDate, -1, -1, -1,""),
                                                                                              new DataColumnDefinition(false, "GAZ_NAME", DataType.sqlVarchar, 100, -1, -1,""),
                                                                                              new DataColumnDefinition(true, "GAZ_DESCRIPTION", DataType.sqlVarchar, 500, -1, -1,""),
                                                                                              new DataColumnDefinition(false, "GAZ_ID", DataType.sqlVarchar, 100, -1, -1,"") ,
                                                                                              new DataColumnDefinition(false, "LAST_MODIFIED_DATE", DataType.sqlDate, 20, -1, -1,"") };

                dataConnection.CreateTable(tableName.ToUpper(), 
                    columnDefinitions, 
                    new string[] { "GAZ_ID" }, 
                    "", 
                    tableSpaceName,
                    false);
            }
        }

        /// <summary>
        /// Guarded by TableExists, so dropping a missing registration table does nothing.
        /// </summary>
        public static void DropRegistrationTable(DataConnection dataConnection, string tableName)
        {
            if (dataConnection.TableExists(tableName))
            {
                dataConnection.DropTable(tableName);
            }
        }
    }
}
