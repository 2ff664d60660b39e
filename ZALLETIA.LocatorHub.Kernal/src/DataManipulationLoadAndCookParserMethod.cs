/*
 * Builds lookup, pivot and term tables by copying rows from a read connection to a write
 * connection with the base class's load helpers, and reshapes rows on their way in through
 * InterceptValuesBeforeInsert. Each builder passes a context name (GENERIC_NUMBER_STRIP,
 * GENERIC_PIVOT or GENERIC_COMPRESSOR) to its loads, and the interceptor switches on that same
 * name. The three fields carry settings from a builder to the interceptor, so each builder sets
 * its field before starting its loads, and a later call overwrites what an earlier one set. The
 * thesaurus builder runs in stages: optional number stripping, distinct values per column, a merge
 * by text, then fuzzy reference rows written with batched commits.
 */
using System;
using System.Collections.Generic;

using ZALLETIA.LocatorHub.Client.Configuration;
using ZALLETIA.LocatorHub.DataManipulation;
using ZALLETIA.LocatorHub.Framework.Connectivity;
using System.Data;
using ZALLETIA.LocatorHub.Framework.Text;

namespace ZALLETIA.LocatorHub.Kernal
{
    public abstract class DataManipulationLoadAndCookParserMethod : DataManipulationPlugInBase
    {
        /// <summary>
        /// Count of leading values that the GENERIC_NUMBER_STRIP interception rewrites; -1 means no
        /// strip table is in use, and the thesaurus builder resets it to -1 on every call.
        /// </summary>
        private int _GenericNumberOfNumberStripColumns = -1;
        /// <summary>
        /// Count of trailing computed values that the GENERIC_PIVOT interception folds into one
        /// number pattern; -1 means the pivot had no extra compute fields.
        /// </summary>
        private int _GenericNumberSpecialColumnsToRemove = -1;
        /// <summary>
        /// Compressor used by the GENERIC_COMPRESSOR interception; it stays null until
        /// GenericCreateTermTable stores one.
        /// </summary>
        private ParserMatchingMethod.CompressedField _GenericCompressor;
        
        public DataManipulationLoadAndCookParserMethod(PlugInProperties inProperties, FrameworkNotification inNotify)
            : base(inProperties, inNotify)
        {
        }

        protected int GenericNumberOfNumberStripColumns
        {
            get { return _GenericNumberOfNumberStripColumns; }
            set { _GenericNumberOfNumberStripColumns = value; }
        }

        /// <summary>
        /// Returns the running record count after four stages, each feeding the next table: strip
        /// copy, distinct values into inTempTable, merge into inTempMergeTable, and fuzzy rows into
        /// inLookupTable. inSourceColumns, inSourceBinaryTypes and inSourceFieldCategories are read
        /// by the same index.
        /// </summary>
        public int GenericCreateThesaurusLookupTable(DataConnection inReadConnection, DataConnection inWriteConnection,
            int inRecordCount, string inSourceTable, string inLookupTable, string inTempTable, string inTempMergeTable,
            string[] inSourceColumns, int[] inSourceBinaryTypes, string[] inSourceFieldCategories,
            string inNumberStripTable, string[] inNumberStripColumns, string[] inNumberStripIDColumns, DataType[] inNumberStripIDColumnTypes,
            int inCommitSize, DataManipulationTask inTask)
		{
			_GenericNumberOfNumberStripColumns = -1;

            List<string> stripcols = new List<string>();
            if (!string.IsNullOrEmpty(inNumberStripTable))
            {
                // Set before the load below so the interception knows how many leading values are
                // strip columns.
                _GenericNumberOfNumberStripColumns = inNumberStripColumns.Length;
                List<DataType> types = new List<DataType>() ;
                foreach (string s in inNumberStripColumns)
                {
                    types.Add(DataType.sqlUnicodeVarchar);
                }
                // Types must line up with chosencols: one sqlUnicodeVarchar per strip column, then the
                // given ID column types in the same order.
                types.AddRange(inNumberStripIDColumnTypes);
                // Strip columns come first in this list, which is what lets the interception treat
                // the first N values as the ones to strip.
                List<string> chosencols = new List<string>();
                chosencols.AddRange(inNumberStripColumns);
                chosencols.AddRange(inNumberStripIDColumns);
                stripcols = new List<string>(inNumberStripColumns);
                // Copies strip and ID columns from the source into the strip table under the
                // GENERIC_NUMBER_STRIP context.
                inRecordCount = LoadDataBySelect(inWriteConnection, inReadConnection,
                    "SELECT " + TextAlgorithm.CommaAppend(chosencols.ToArray(), ",") + " FROM " + inSourceTable,
                    null,
                    inNumberStripTable, chosencols.ToArray(), inCommitSize, inRecordCount, types.ToArray(), inTask, "GENERIC_NUMBER_STRIP");
                
            }

            // With no strip table, stripcols is empty and every column is read from the source
            // table.
            for (int i = 0; i < inSourceColumns.Length; i++)
            {              
                // Columns that were copied into the strip table are read from there, so their
                // values arrive with number prefixes and postfixes removed.
                if (stripcols.Contains(inSourceColumns[i]))
                {
                    // Each distinct value is tagged with the column's binary type as a constant
                    // BINTYPE and given a new ID from the SEQ_ sequence of the temp table.
                    inRecordCount = LoadDataBySelectWithIdentity(inWriteConnection, inReadConnection,
                        "SELECT DISTINCT " + inSourceColumns[i]
                        + ", " + inReadConnection.FieldShortCut(inSourceBinaryTypes[i].ToString(), "BINTYPE") + " FROM " + inNumberStripTable, null,
                        inTempTable, new string[] { "NAMETEXT", "BINTYPE" } , "ID", "SEQ_" + inTempTable, inCommitSize, inRecordCount, new DataType[] { DataType.sqlUnicodeVarchar, DataType.sqlInt },
                        inTask, "LOCATION");
                }
                else
                {
                    inRecordCount = LoadDataBySelectWithIdentity(inWriteConnection, inReadConnection,
                        "SELECT DISTINCT " + inSourceColumns[i]
                        + ", " + inReadConnection.FieldShortCut(inSourceBinaryTypes[i].ToString(), "BINTYPE") + " FROM " + inSourceTable, null,
                        inTempTable, new string[] { "NAMETEXT", "BINTYPE" }, "ID", "SEQ_" + inTempTable, inCommitSize, inRecordCount, new DataType[] { DataType.sqlUnicodeVarchar, DataType.sqlInt },
                        inTask, "LOCATION");
                }
            }
            // Merges values that appeared under several columns; if the binary types are separate
            // bit flags the sum acts as a bitwise OR, for example a name found under types 2 and 8
            // gets BINTYPE 10. The length filter drops empty text.
            inRecordCount = LoadDataBySelectWithIdentity(inWriteConnection, inReadConnection,
                "SELECT NAMETEXT, SUM(BINTYPE) FROM " + inTempTable
                + " WHERE " + inReadConnection.FunctionName(FunctionConversion.Length) +
                "(NAMETEXT)>0 GROUP BY NAMETEXT",
                null,
                inTempMergeTable, new string[] { "NAMETEXT", "BINTYPE" } , "ID", "SEQ_" + inTempMergeTable, inCommitSize, inRecordCount, new DataType[] { DataType.sqlUnicodeVarchar, DataType.sqlInt },
                inTask, inTempTable);

            // Reads the merged rows as ID, NAMETEXT, BINTYPE, the column order
            // GenericBuildFieldFuzzyReferenceRecords expects.
            inRecordCount = GenericBuildFieldFuzzyReferenceRecords(inWriteConnection, inReadConnection, "SELECT ID, NAMETEXT, BINTYPE FROM " + inTempMergeTable, null, inLookupTable, inCommitSize, inRecordCount, inTask, "LOCATION_LOOKUP", inSourceBinaryTypes, inSourceFieldCategories, inCommitSize);

            return inRecordCount;
        }

		protected int GenericNumberSpecialColumnsToRemove
		{
			get { return _GenericNumberSpecialColumnsToRemove; }
			set { _GenericNumberSpecialColumnsToRemove = value; }
		}


        /// <summary>
        /// Builds one pivot row per distinct combination of lookup IDs, joining each pivot column
        /// to the lookup table on NAMETEXT, and returns the running record count.
        /// </summary>
        public int GenericCreatePivotTable(DataConnection inReadConnection, DataConnection inWriteConnection,
            int inRecordCount, string inPivotTableName, string inSourceTable, string inSourceLkpTable, string[] inPivotColumns,
            string[] inAdditionalColumns, DataType[] inAdditionalColumnTypes, string inIdentityColumnIfUsed, string inIdentitySequenceNameIfUsed,
            string[] inExtraTables, string[] inExtraComputeFields, int inCommitSize, DataManipulationTask inTask)
        {
			// One alias per pivot column, so at most 17 pivot columns can be joined.
			string[] alphanames = new string[] { "A", "B", "C", "D", "E", "F", "G", "H", "I", "J", "K", "L", "M", "N", "O", "P", "Q" };
			// Aliases for the extra tables; inExtraTables is walked two entries at a time, so it
			// holds at most 14 entries.
			string[] talphanames = new string[] { "TA", "TB", "TC", "TD", "TE", "TF", "TG" };
			string selectStatement = "SELECT DISTINCT ";
			string tables = "FROM " + inReadConnection.TableShortCut(inSourceTable, "Z") + " ";
            if (inExtraTables != null)
			{
				int ipos = 0;
				// Only the even-indexed entries are read as table names; each is inner joined to
				// the source on ID.
				for (int i = 0; i < inExtraTables.Length; i += 2)
				{
					tables = tables + " INNER JOIN " + inReadConnection.TableShortCut(inExtraTables[i], talphanames[ipos]) + " ON Z.ID=" + talphanames[ipos] + ".ID ";
					ipos++;
				}
			}
			List<DataType> typesPassed = new List<DataType>();
			List<string> namesCopied = new List<string>();

			for (int i = 0; i < inPivotColumns.Length; i++)
			{
				if (i != 0)
				{
					selectStatement = selectStatement + ", ";
				}
				// A pivot value with no match in the lookup table yields -1 instead of null.
				selectStatement = selectStatement + inReadConnection.FunctionExpansion(FunctionConversion.IsNull, new string[] { alphanames[i] + ".ID", "-1" });
				// this must be a number as its an ID
				typesPassed.Add(DataType.sqlInt);

				// A braced column refers to an extra table as {Tk}.name, where k indexes the TA to
				// TG aliases, so {T0}.ROAD is read as TA.ROAD and its target column is ROAD_ID.
				if (inPivotColumns[i].StartsWith("{"))
				{
					string pivotcolumn = "";
					for (int k = 0; k < talphanames.Length; k++)
					{
						// must be a reference to a joiner table
						pivotcolumn = inPivotColumns[i].Replace("{T" + k.ToString() + "}.", talphanames[k] + ".");
						// The replace changed something only when this k is the one referenced, so
						// the loop stops at the first match.
						if (pivotcolumn != inPivotColumns[i])
						{
							//  we are realy taking this one
							string newcolname = inPivotColumns[i].Replace("{T" + k.ToString() + "}.", ""); // take out any reference to the joiner table if its there
							namesCopied.Add(newcolname + "_ID");
							tables = tables + " LEFT OUTER JOIN " + inReadConnection.TableShortCut(inSourceLkpTable, alphanames[i])
								+ " ON " + pivotcolumn + "=" + alphanames[i] + ".NAMETEXT ";
							break;
						}
					}
				}
				else
				{
					// A plain column is read from the source alias Z and joined to the lookup
					// table under its own alias.
					namesCopied.Add(inPivotColumns[i] + "_ID");
					tables = tables + " LEFT OUTER JOIN " + inReadConnection.TableShortCut(inSourceLkpTable, alphanames[i])
						+ " ON Z." + inPivotColumns[i] + "=" + alphanames[i] + ".NAMETEXT ";
				}
			}
			// pivot in all the other fields -- these are not pass through via functional references and therefore must be unqoted plain names
			if (inAdditionalColumns != null)
			{
				for (int i = 0; i < inAdditionalColumns.Length; i++)
				{
					// Braced names get a target name and type but no select expression, so the
					// selected values and the target names differ in count by these entries.
					if (!inAdditionalColumns[i].Contains("{"))
					{
						// not a special function
						selectStatement = selectStatement + ", ";
						selectStatement = selectStatement + "Z." + inAdditionalColumns[i];
					}
					// The braces are stripped so the target column name is plain.
					namesCopied.Add(inAdditionalColumns[i].Replace("{","").Replace("}",""));
					typesPassed.Add(inAdditionalColumnTypes[i]);
				}
			}
            // pivot in the special columns to be removed after insert
            _GenericNumberSpecialColumnsToRemove = -1;
            if (inExtraComputeFields != null)
            {
				// Stored for the GENERIC_PIVOT interception; an empty array still gives 0 here, so
				// the interception appends a pattern built from no values.
				_GenericNumberSpecialColumnsToRemove = inExtraComputeFields.Length;
                for (int i = 0; i < inExtraComputeFields.Length; i++)
                {
                        // Compute fields go last in the select, which is where the interception
                        // takes them from.
                        selectStatement = selectStatement + ", ";
                        selectStatement = selectStatement + "Z." + inExtraComputeFields[i];
                }
			}

			// now we have all the support fields set up the the insert
			if (string.IsNullOrEmpty(inIdentityColumnIfUsed))
			{
				// Without an identity column the rows are loaded as selected; otherwise the
				// identity column is filled from the given sequence.
				inRecordCount = LoadDataBySelect(inWriteConnection, inReadConnection,
					selectStatement + " " + tables,
					null,
					inPivotTableName, namesCopied.ToArray(), inCommitSize, inRecordCount, typesPassed.ToArray(), inTask, "GENERIC_PIVOT");
			}
			else
			{
				inRecordCount = LoadDataBySelectWithIdentity(inWriteConnection, inReadConnection,
					selectStatement + " " + tables,
					null,
					inPivotTableName, namesCopied.ToArray(), inIdentityColumnIfUsed, inIdentitySequenceNameIfUsed, inCommitSize, inRecordCount, typesPassed.ToArray(), inTask, "GENERIC_PIVOT");
			}


            return inRecordCount;
        }

        /// <summary>
        /// Writes one row per source record holding the record's ID and its required fields packed
        /// into a single BUNDLEREC string, and returns the running record count.
        /// </summary>
        public int GenericCreateTermTable(DataConnection inReadConnection, DataConnection inWriteConnection,
            int inRecordCount, string inSourceTable, 
            string inTermTableName, string[] inRequiredCompressedFields, ParserMatchingMethod.CompressedField inCompressor, int inPartitionSize,
            int inCommitSize, string inDataTableSpace, DataManipulationTask inTask)
        {            
            // Stored before the load so the GENERIC_COMPRESSOR interception can pack each row.
            _GenericCompressor = inCompressor;
            string selectStatement = "SELECT ";
            for (int i = 0; i < inRequiredCompressedFields.Length; i++)
            {
                if (i != 0)
                {
                    selectStatement = selectStatement + ",";
                }
                selectStatement = selectStatement + "Z." + inRequiredCompressedFields[i];
            }
            // add a back reference to itself, so that the processors can pick up the data
            selectStatement = selectStatement + ",Z.ID";
            selectStatement = selectStatement + " FROM " + inReadConnection.TableShortCut(inSourceTable, "Z");
            // A partition size of -1 means a plain load; any other value loads into partitions
            // keyed on ID.
            if (inPartitionSize == -1)
            {
                inRecordCount = LoadDataBySelect(inWriteConnection, inReadConnection,
                selectStatement,
                null,
                inTermTableName, new string[] { "ID", "BUNDLEREC" }, inCommitSize, inRecordCount,
                new DataType[] { DataType.sqlInt, DataType.sqlUnicodeVarchar }, inTask, "GENERIC_COMPRESSOR");
            }
            else
            {
                // The column definitions fix ID as an int and BUNDLEREC as a Unicode varchar of
                // length 1000.
                inRecordCount = LoadDataBySelectIntoPartitions(inWriteConnection, inReadConnection,
                selectStatement,
                null,
                inTermTableName, new string[] { "ID", "BUNDLEREC" }, inCommitSize, inRecordCount,
                new DataType[] { DataType.sqlInt, DataType.sqlUnicodeVarchar }, inTask, "GENERIC_COMPRESSOR", "ID", inPartitionSize,
                new DataColumnDefinition[] {
                    new DataColumnDefinition(false, "ID", DataType.sqlInt, -1, -1, -1, ""),
                    new DataColumnDefinition(true, "BUNDLEREC", DataType.sqlUnicodeVarchar, 1000, -1, -1, "")
                },  new string[] { "ID" }, "", inDataTableSpace, true, true);
            }

            return inRecordCount;
        }

        /// <summary>
        /// Reads rows as ID, text, binary type; for each row it writes every fuzzy variation of
        /// every alternative phrase to inDestTableName, committing in batches, and returns
        /// initialCount plus the rows read.
        /// </summary>
        public int GenericBuildFieldFuzzyReferenceRecords(DataConnection inConn, DataConnection inReadConn, string selectStatement, object[] inArgs, string inDestTableName, int transactionCommitSize, // iCommitSize is the number of UPDATE/DELETE/INSERT calls to buffer before sending to the DB
            int initialCount, DataManipulationTask inTask, string inContext, int[] bintypes, string[] mapbintype, int inCommitSize)
        {
            int k = initialCount;
            int uncommitedcount = 0;
            Dictionary<string, List<string>> realname;
            List<string> realphrase;

            IDataReader inpputdatastream = null;
            List<string> fuzzystrings = new List<string>();
            long formID = 0;
            int sourcebintype = 0;
            int bintype = 0;
            int scounter = 0;
            int oloop = 0;
            string cleanText = "";

            inConn.StartTransaction();

            // The insert is prepared once and reused for every row written.
            PreparedCommand inData = inConn.ConstructPreparedCommand("INSERT INTO " + inDestTableName + " (ID, RID, CLEAN_TEXT, MDX_TEXT, BINTYPE) VALUES (::COL0, ::COL1, ::COL2, ::COL3, ::COL4)", new DataType[] { DataType.sqlInt, DataType.sqlInt, DataType.sqlUnicodeVarchar, DataType.sqlUnicodeVarchar, DataType.sqlInt});

            try
            {
                inpputdatastream = inReadConn.ExecuteDataReader(selectStatement, inArgs);
                try
                {
                    while (inpputdatastream.Read())
                    {
                        // Counted before the null check, so rows with null text still add to the
                        // returned count.
                        k++;
                        if (!inpputdatastream.IsDBNull(1))
                        {
                            formID = Convert.ToInt64(inpputdatastream.GetValue(0));
                            sourcebintype = Convert.ToInt32(inpputdatastream.GetValue(2));                      
                            fuzzystrings = new List<string>();
                            
                            // A category is chosen when all bits of its flag are set in the row's
                            // binary type; a category name shared by two flags is kept once.
                            for (int a = 0; a < bintypes.Length; a++)
                            {
                                if ((sourcebintype & bintypes[a]) == bintypes[a] && !fuzzystrings.Contains(mapbintype[a]))
                                {
                                    fuzzystrings.Add(mapbintype[a]);
                                }
                            }

                            realname = new Dictionary<string, List<string>>();
                            realphrase = new List<string>();
                            foreach (string bt in fuzzystrings)
                            {
                                // Alternatives are generated per category, and realphrase keeps
                                // each phrase once even when several categories produce it.
                                List<string> designlist = GenerateCustomAlternativeDescriptions((string)inpputdatastream.GetValue(1), bt);
                                realname.Add(bt, designlist);
                                foreach (string ste in designlist)
                                {
                                    if (!realphrase.Contains(ste))
                                    {
                                        realphrase.Add(ste);
                                    }
                                }
                            }

                            // oloop numbers the inserted rows of one source record from 1 upward
                            // across all its phrases.
                            oloop = 1;
                            foreach (string s in realphrase)
                            {                           
                                bintype = 0;
                                // A phrase's binary type is the sum of the chosen flags whose
                                // category produced that phrase.
                                for (int a = 0; a < bintypes.Length; a++)
                                {
                                    if ((sourcebintype & bintypes[a]) == bintypes[a] && realname[mapbintype[a]].Contains(s))
                                    {
                                        bintype += bintypes[a];
                                    }
                                }

                                cleanText = GenerateCleanTextForm(s);

                                // Phrases whose clean form is empty write no rows.
                                if (!string.IsNullOrEmpty(cleanText))
                                {
                                    List<string> ss = GenerateFuzzyVariations(s);
                                    scounter = 0;
                                    foreach (string s2 in ss)
                                    {
                                        if (!string.IsNullOrEmpty(s2))
                                        {
                                            // The first variation of a phrase gets a positive RID
                                            // and later ones a negative RID; a phrase with two
                                            // variations followed by one with three gives RIDs 1,
                                            // -2, 3, -4, -5.
                                            inData.ExecuteNonQuery(new Object[] { formID, (scounter == 0 ? oloop : oloop * -1), cleanText, s2, bintype});
                                            uncommitedcount++;
                                            scounter++;
                                            oloop++;
                                        }
                                    }
                                }
                            }

                        }

                        // Checked only after a whole source row, so a batch can go beyond the
                        // commit size by the rows one record produced.
                        if (uncommitedcount >= transactionCommitSize)
                        {
                            uncommitedcount = 0;
                            inConn.CommitTransaction();
                            inConn.StartTransaction();
                        }

                        // Progress is reported every 1000 rows read, with -1 passed as the total.
                        if (inTask != null && k % 1000 == 0)
                        {
                            RaiseDataManipulationTaskProgress(inTask, k, -1);
                        }
                        if (base.HasBeenCancelled)
                        {
                            break;
                        }
                    }
                }
                finally
                {
                    if (inpputdatastream != null)
                    {
                        inpputdatastream.Dispose();
                    }
                }
            }
            finally
            {
                if (inData != null)
                {
                    ((IDisposable)inData).Dispose();
                }
            }
            
            // On cancellation only the open batch is rolled back; batches already committed stay
            // in the table.
            if (!base.HasBeenCancelled)
            {
                inConn.CommitTransaction();
            }
            else
            {
                inConn.RollbackTransaction();
            }
            
            return k;
        }


        /// <summary>
        /// Clean text is taken after Latin accents are removed.
        /// </summary>
        private string GenerateCleanTextForm(string inText)
        {
            inText = TextAlgorithm.RemoveLatinAccentedChars(inText);
            return TextAlgorithm.CleanForm(inText);
        }

        /// <summary>
        /// Variations are generated from the accent-free text.
        /// </summary>
        private List<string> GenerateFuzzyVariations(string inText)
        {
            inText = TextAlgorithm.RemoveLatinAccentedChars(inText);            
            return TextAlgorithm.GetFuzzyVariations(inText);
        }

        /// <summary>
        /// Rewrites each row before insert according to the context name its load passed; names
        /// with no case here go to the base class.
        /// </summary>
        protected override void InterceptValuesBeforeInsert(List<object> ValuesBeforeInsert, string inContextName)
        {
            switch (inContextName)
            {
                case "GENERIC_COMPRESSOR":
                    // The last value is the ID selected after the compressed fields; for values
                    // [road, town, 42] the row becomes [42, packed(road, town)], matching the ID
                    // and BUNDLEREC columns.
                    object tempVal = ValuesBeforeInsert[ValuesBeforeInsert.Count - 1];
                    ValuesBeforeInsert.RemoveAt(ValuesBeforeInsert.Count - 1);
                    string csString = _GenericCompressor.CompressFieldvalues(ValuesBeforeInsert.ToArray());
                    ValuesBeforeInsert.Clear();
                    ValuesBeforeInsert.Add(tempVal);
                    ValuesBeforeInsert.Add(csString);
                    break;
                case "GENERIC_PIVOT":
                    // get rid of the special fields which will be use not to generate a bundlerec
                    // take the bundle fields out of the valuebeforeinsert and generate the number pattern
                    if (GenericNumberSpecialColumnsToRemove > -1)
                    {
                        // Values are taken off the end, so numfields holds the compute fields in
                        // reverse order: compute fields P, Q give numfields [q, p].
                        List<object> numfields = new List<object>();
                        for (int i = 0; i < GenericNumberSpecialColumnsToRemove; i++)
                        {
                            numfields.Add(ValuesBeforeInsert[ValuesBeforeInsert.Count - 1]);
                            ValuesBeforeInsert.RemoveAt(ValuesBeforeInsert.Count - 1);
                        }
                        // The trailing compute values are replaced by one pattern value, which
                        // brings the row count in line with the target names when one braced
                        // additional column was given.
                        ValuesBeforeInsert.Add(BuildNumberPattern(numfields.ToArray()));
                    }
                    break;
				case "GENERIC_NUMBER_STRIP":
					if (_GenericNumberOfNumberStripColumns > -1)
					{
						// Only the first N values, the strip columns, are rewritten; the ID values
						// after them are left as read.
						for (int i = 0; i < ValuesBeforeInsert.Count; i++)
						{
							if (i < _GenericNumberOfNumberStripColumns)
							{
								ValuesBeforeInsert[i] = RemoveNumberPrefixAndPostfix(ValuesBeforeInsert[i]);
							}
						}
					}
					break;
                default:
                    base.InterceptValuesBeforeInsert(ValuesBeforeInsert, inContextName);
                    break;
            }
        }
    }
}
