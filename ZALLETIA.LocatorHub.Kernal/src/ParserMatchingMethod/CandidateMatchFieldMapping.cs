using System;
using System.Collections.Generic;
using System.Data;
using ZALLETIA.LocatorHub.Framework.Connectivity;

namespace ZALLETIA.LocatorHub.Kernal.ParserMatchingMethod
{
    /// <summary>
    /// This class represents a given candidate lookup after mapping has occured. It maps the result
    /// columns of a candidate match onto the fields of the underlying candidate database.
    /// </summary>
    public class CandidateMatchFieldMapping
    {
        private List<string> _FieldSelects = new List<string>();
        private int _PickListLevel;
        /// <summary>
        /// The primary ID field used in a result match set
        /// </summary>
        private string _RecordIdField;
        /// <summary>
        /// If any, the secondary ID field used in a result match set
        /// </summary>
        private string _FamilyIdField;
        /// <summary>
        /// The field selection set returned in a result match set.
        /// </summary>
        private string[] _FieldSelection;
        private List<string> _InnerJoinTables = new List<string>();
        private Dictionary<string, List<string>> _InnerJoinFields = new Dictionary<string, List<string>>();
        private ComplexIdFieldGenerate _RecordIdGenerate;
        private ComplexIdFieldGenerate _FamilyIdGenerate;
        private Dictionary<string, string> _Pairs;
        private Dictionary<string, string> _JoinConditions = new Dictionary<string, string>();
        private CompressedField _Compress;
        private string _PostExpansionTable = "";
        private int _ParitionSize = -1;
        /// <summary>
        /// Identity
        /// </summary>
        private string _Identity;

        /// <summary>
        /// CandidateMatchFieldMapping Constructor
        /// </summary>
        /// <param name="fieldpairs">Source attribute name, destination source field name pairs</param>
        /// <param name="inFamilyIdField">Family ID field name</param>
        /// <param name="inRecordIdField">Record ID field name</param>
        /// <param name="inPickListLevel">Pick list level of matched fields</param>
        /// <param name="inFieldSelects">Kernal dictionary fields to fieldselect</param>
        /// <param name="inIdentity">Identity of the UI ResultSet these fields match to</param>
        /// <param name="inCompressField">Compressed field used for candidate set.</param>
        public CandidateMatchFieldMapping(string[] fieldpairs, string inFamilyIdField, string inRecordIdField, int inPickListLevel, string[] inFieldSelects, string inIdentity, CompressedField inCompressField)
        {
            // The second constructor leaves the id field names empty, so GetColumnValue relies on
            // the generators being non-null there.
            _Pairs = ConstructFieldDictionaryMapping(fieldpairs);
            _PickListLevel = inPickListLevel;
            _RecordIdField = inRecordIdField;
            _FamilyIdField = inFamilyIdField;
            _FieldSelection = inFieldSelects;
            _Compress = inCompressField;
            _Identity = inIdentity;
            // A copy of the selects used for membership checks in GetColumnValue; the original
            // array is still used to build the SELECT list.
            _FieldSelects = new List<string>(inFieldSelects);
        }

        /// <summary>
        /// CandidateMatchFieldMapping Constructor
        /// </summary>
        /// <param name="fieldpairs">Source attribute name, destination source field name pairs</param>
        /// <param name="inFamilyIdGenerate">ID Generate for complex case dynamic field sets used to generate a family ID</param>
        /// <param name="inRecordIdGenerate">ID Generate for complex case dynamic field sets used to generate a record ID</param>
        /// <param name="inPickListLevel">Pick list level of matched fields</param>
        /// <param name="inFieldSelects">Kernal dictionary fields to fieldselect</param>
        /// <param name="inIdentity">Identity of the UI ResultSet these fields match to</param>
        /// <param name="inCompressField">Compressed field used for candidate set.</param>
        public CandidateMatchFieldMapping(string[] fieldpairs, ComplexIdFieldGenerate inFamilyIdGenerate, ComplexIdFieldGenerate inRecordIdGenerate, int inPickListLevel, string[] inFieldSelects, string inIdentity, CompressedField inCompressField)
        {
            _Pairs = ConstructFieldDictionaryMapping(fieldpairs);
            _PickListLevel = inPickListLevel;
            _RecordIdField = "";
            _FamilyIdField = "";
            _RecordIdGenerate = inRecordIdGenerate;
            _FamilyIdGenerate = inFamilyIdGenerate;
            _FieldSelection = inFieldSelects;
            _FieldSelects = new List<string>(inFieldSelects);
            _Compress = inCompressField;
            _Identity = inIdentity;
        }

        /// <summary>
        /// Compress fields from candidate set
        /// </summary>
        public CompressedField CompressField
        {
            get
            {
                return _Compress;
            }
        }

        /// <summary>
        /// Identity of the UI result set this mapping is for
        /// </summary>
        public string Identity
        {
            get
            {
                return _Identity;
            }
        }

        /// <summary>
        /// Adds an additional inner join statement to the query
        /// </summary>
        /// <param name="inTableName">Database of table to join</param>
        /// <param name="inFieldName">Field name produced by this join to add to the return set</param>
        /// <param name="inJoinCondition">SQL condition to join on. Pivot table is aliased as {BASE} and the jointable as {THIS}</param>
        public void AddInnerJoinField(string inTableName, string inFieldName, string inJoinCondition)
        {
            // Only the first join condition for a table is kept; later calls for the same table
            // only add fields and ignore their condition.
            if (!_InnerJoinTables.Contains(inTableName))
            {
                _InnerJoinTables.Add(inTableName);
                _InnerJoinFields.Add(inTableName, new List<string>());
                _JoinConditions.Add(inTableName, inJoinCondition);
            }
            _InnerJoinFields[inTableName].Add(inFieldName);
        }

        /// <summary>
        /// Adds a post expansion join table and its partition size to the resulting table.
        /// </summary>
        /// <param name="inTableName">Table name to post expansion join</param>
        /// <param name="inPartitionSize">Partition size, or -1 if unlimited</param>
        public void AddPostExpansionJoin(string inTableName, int inPartitionSize)
        {
            _PostExpansionTable = inTableName;
            _ParitionSize = inPartitionSize;
        }

        /// <summary>
        /// Gets the post expansion join table, or nothing if not specified
        /// </summary>
        public string PostExpansionJoinTable
        {
            get { return _PostExpansionTable; }
        }

        /// <summary>
        /// Gets the partition size of a postexpansion table, or -1 if unlimited.
        /// </summary>
        public int PartitionSize
        {
            get { return _ParitionSize; }
        }

        /// <summary>
        /// Constructs a list of inner join(s) depending on requirements.
        /// </summary>
        /// <param name="inBaseTableAlias">The alias of the base table - That is the base database containing the candidate set itself.</param>
        /// <param name="inConn">The connected data connection</param>
        /// <returns></returns>
        public string ConstructInnerJoins(string inBaseTableAlias, DataConnection inConn)
        {
            string SQL = "";
            int Ref = 0;
            // Join tables are aliased EX1, EX2... in insertion order; FieldSelectionList numbers
            // them the same way, so both must iterate _InnerJoinTables in the same order.
            if (_InnerJoinTables.Count > 0)
            {
                foreach (string jointable in _InnerJoinTables)
                {
                    Ref++;
                    // With "{BASE}.ID = {THIS}.ID" and base alias P, the second join table gets
                    // "P.ID = EX2.ID".
                    SQL += " INNER JOIN " + inConn.TableShortCut(jointable, "EX" + Ref.ToString()) + " ON " + _JoinConditions[jointable].Replace("{BASE}", inBaseTableAlias).Replace("{THIS}", "EX" + Ref.ToString()) + " ";
                }
            }
            return SQL;
        }

        /// <summary>
        /// Cobstructs the hash table of kernal source attribute external database field mapping.
        /// </summary>
        /// <param name="fieldspairs"></param>
        /// <returns></returns>
        private Dictionary<string, string> ConstructFieldDictionaryMapping(string[] fieldspairs)
        {
            Dictionary<string, string> FieldDictionary = new Dictionary<string, string>();
            // The array alternates source name, destination field; an odd trailing entry is
            // ignored, and a repeated source name throws from Dictionary.Add.
            for (int Ref = 0; Ref < fieldspairs.Length - 1; Ref += 2)
            {
                FieldDictionary.Add(fieldspairs[Ref], fieldspairs[Ref + 1]);
            }
            return FieldDictionary;
        }

        /// <summary>
        /// Constructs the field selection list expansion (the item in the SELECT part of the SQL) to use
        /// to return all nessessary values
        /// </summary>
        /// <param name="inBaseTableAlias"></param>
        /// <returns></returns>
        public string FieldSelectionList(string inBaseTableAlias)
        {
            string SQL = "";
            foreach (string Field in _FieldSelection)
            {
                // The comma is added before every item except the first, so an empty selection and
                // no join fields yield an empty string.
                if (!string.IsNullOrEmpty(SQL))
                {
                    SQL += ",";
                }
                SQL += inBaseTableAlias + "." + Field;
            }
            int Ref = 0;
            foreach (string jointable in _InnerJoinTables)
            {
                Ref++;
                foreach (string Field in _InnerJoinFields[jointable])
                {
                    if (!string.IsNullOrEmpty(SQL))
                    {
                        SQL += ",";
                    }
                    // Join fields use the same EX numbering as ConstructInnerJoins, e.g. a field F
                    // on the first join table becomes "EX1.F".
                    SQL += "EX" + Ref.ToString() + "." + Field;
                }
            }

            return SQL;
        }

        /// <summary>
        /// Gets the data value for a given column name in the resultset - building a complex document record element
        /// if required.
        /// </summary>
        /// <param name="inColumnName"></param>
        /// <param name="inField"></param>
        /// <param name="inRow"></param>
        /// <param name="compressedvalues"></param>
        /// <param name="inParserMatches"></param>
        /// <returns></returns>
        public object GetColumnValue(string inColumnName, CompressedField inField, DataRow inRow, Dictionary<string, object> compressedvalues, Dictionary<string, string> inParserMatches)
        {
            string mappedcolumn;
            switch (inColumnName)
            {
                // Reserved column names are handled before the field pair lookup, so a pair mapped
                // to one of these names is never used.
                case "____LOCATOR___RESELECTDATA":
                    return DBNull.Value;
                case "____________LOCATOR___EXPANDER":
                    // The identity is only returned for a row whose compressed column was absent
                    // while a compressed field is defined.
                    if (compressedvalues == null && inField != null)
                    {
                        return _Identity;
                    }
                    return DBNull.Value;
                case "___LOCATOR__TYPEOFMATCH": // building or simulating the type of match field
                    return _PickListLevel;
                case "_____LOCATOR___ID": // building this id using the record id generate or the record id field
                    if (_RecordIdGenerate != null)
                    {
                        return _RecordIdGenerate.GenerateId(inRow, inParserMatches);
                    }
                    else
                    {
                        // Without a generator the record id column value is used as text; an empty
                        // _RecordIdField here makes the column lookup fail.
                        return inRow[_RecordIdField].ToString();
                    }
                case "_____LOCATOR__FAMILY_ID":
                    if (_FamilyIdGenerate != null)
                    {
                        return _FamilyIdGenerate.GenerateId(inRow, inParserMatches);
                    }
                    else
                    {
                        if (inField != null)
                        {
                            if (inField.IsCompressedField(_FamilyIdField))
                            {
                                // A compressed family id with no decoded values yields DBNull
                                // rather than reading the row.
                                if (compressedvalues == null)
                                {
                                    return DBNull.Value;
                                }
                                else
                                {
                                    // Indexing throws if the decoded values lack the family id
                                    // key.
                                    return compressedvalues[_FamilyIdField];
                                }
                            }
                        }
                        return inRow[_FamilyIdField].ToString();
                    }
            }
            if (inField != null && inField.IsCompressedField(inColumnName))
            {
                // When the row had no compressed column, a compressed column is read straight
                // from the row only if its mapped field was actually selected.
                if (compressedvalues == null)
                {
                    if (_Pairs.ContainsKey(inColumnName) && _FieldSelects.Contains(_Pairs[inColumnName]))
                    {
                        return inRow[_Pairs[inColumnName]];
                    }
                    else
                    {
                        return DBNull.Value;
                    }
                }
                else
                {
                    return compressedvalues[inColumnName];
                }
            }
            else if (_Pairs.ContainsKey(inColumnName))
            {
                mappedcolumn = _Pairs[inColumnName];
                // Mappings starting with "@@" refer to parser matches, not database
                // columns, and yield DBNull when the parser recorded no match.
                if (mappedcolumn.StartsWith("@@"))
                {
                    if (inParserMatches.ContainsKey(mappedcolumn))
                    {
                        return inParserMatches[mappedcolumn];
                    }
                    else
                    {
                        return DBNull.Value;
                    }
                }
                return inRow[mappedcolumn];
            }
            else
            {
                return DBNull.Value;
            }
        }
    }
}
