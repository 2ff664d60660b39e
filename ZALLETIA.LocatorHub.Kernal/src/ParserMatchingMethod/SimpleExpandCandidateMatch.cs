/*
 * Expands a candidate row by querying a pivot table for the records it stands for. ExpandItem
 * builds one SELECT from the column mappings, filtered by the row's ID fields, its stored reselect
 * condition and any extra clauses. It runs the query through the target's caching connection and
 * turns each returned row into a dictionary keyed by the required columns. A subclass narrows
 * results by postcode outcode through the ExtraClause and IsValid hooks.
 */
#region Using Directives 
using System;
using System.Collections.Generic;
using System.Data;

using ZALLETIA.LocatorHub.Framework.Text;
using ZALLETIA.LocatorHub.DataManipulation;
using ZALLETIA.LocatorHub.Framework.Connectivity;

#endregion

namespace ZALLETIA.LocatorHub.Kernal.ParserMatchingMethod
{
    public class SimpleExpandCandidateMatch : ExpandCandidateMatch
    {
        private string[] _IDFields;
        private string _PivotTable;
        /// <summary>
        /// Serves both as the row limit in the query and as a signal: a result of exactly this many
        /// rows is treated as too many to expand.
        /// </summary>
        private int _MaxAllowedResultSelect;
        private CandidateMatchFieldMapping _BindColumnMappings;
        private CompressedField _CompressedField;

        public SimpleExpandCandidateMatch(TargetLogic inLogic, int inPickListLevel,
                                string[] inIDFIelds,
                                string inPivotTable,
                                int inMaxAllowed,
                                CandidateMatchFieldMapping inBindings,
                                CompressedField inField) : base(inLogic, inPickListLevel)
        {
            _IDFields = inIDFIelds;
            _PivotTable = inPivotTable;
            _MaxAllowedResultSelect = inMaxAllowed;
            _BindColumnMappings = inBindings;
            _CompressedField = inField;
        }

        /// <summary>
        /// Hook called for each built record; the base class accepts every record.
        /// </summary>
        protected virtual bool IsValid(Dictionary<string,object> inCandidate, DataRow inRow)
        {
            return true;
        }

        protected virtual string ExtraClause(DataRow inRow, List<Dictionary<string, object>> FoundRecords, DataColumnCollection inRequiredColumns, OperationContext inContext)
        {
            return "";
        }

        public override bool ExpandItem(DataRow inRow, List<Dictionary<string, object>> FoundRecords, DataColumnCollection inRequiredColumns, OperationContext inContext)
        {
            // The token {P} marks the pivot table alias throughout. It becomes P only after the
            // whole statement is assembled, so mapping and join text can use the same token.
            string sql =  "SELECT " + Connection.MaxRecordClause(_MaxAllowedResultSelect, MaxRecordClausePosition.FollowingSelectStatement, false) + " " + 
                               _BindColumnMappings.FieldSelectionList("{P}") + " FROM " +
                               Connection.TableShortCut(_PivotTable, "{P}") + " " + _BindColumnMappings.ConstructInnerJoins("{P}",Connection) + " ";
            // Stays empty here and is only passed through to the column mapping.
            Dictionary<string, string> parsermatches = new Dictionary<string, string>();
            string clause = "";
            foreach (string s in _IDFields)
            {
                if (!string.IsNullOrEmpty(clause)) { clause = clause + " AND "; }
                // Each ID value is read as an integer. With ID fields A and B and a row holding 5
                // and DBNull, the clause becomes "{P}.A=5 AND {P}.B IS NULL".
                clause = clause + "{P}." + s + (inRow[s] == DBNull.Value ? " IS NULL" : "=" + Convert.ToInt32(inRow[s]).ToString());
            }

            // The row must carry a ____LOCATOR___RESELECTDATA column, because the DataRow indexer
            // throws for an unknown column name. A non-empty value is ANDed in as SQL text.
            if (!string.IsNullOrEmpty(inRow["____LOCATOR___RESELECTDATA"].ToString()))
            {
                clause = clause + " AND " + inRow["____LOCATOR___RESELECTDATA"].ToString();
            }

            string extraclause = ExtraClause(inRow, FoundRecords, inRequiredColumns, inContext);
            if (!string.IsNullOrEmpty(extraclause))
            {
                clause = clause + " AND " + extraclause;
            }

            if (!string.IsNullOrEmpty(ExtraSelectResultItemClause))
            {
                clause = clause + " AND " + ExtraSelectResultItemClause;
            }

            sql = sql + " WHERE " + clause;
            sql = sql.Replace("{P}", "P");

            DataTable dtResult = Target.CachingConnection.ExecuteDataTable(sql);

            // When the row count differs from the cap and a post-expansion join table is
            // configured, the context's cached expander for that table adds its bundle column to
            // the result.
            if (dtResult.Rows.Count != _MaxAllowedResultSelect && !string.IsNullOrEmpty(_BindColumnMappings.PostExpansionJoinTable))
            {
                ReselectCompressedField exp = inContext.FindCompressedFieldExpander(_BindColumnMappings.PostExpansionJoinTable, 
                                                                                    _BindColumnMappings.PartitionSize);
                dtResult = exp.AddBundleRecColumn(dtResult, Target.CachingConnection);
            }

            if (dtResult.Rows.Count == 0)
            {
                return false;
            }
            // Returns false with nothing added when no rows come back. When the row count differs
            // from the cap, it adds every built record that passes IsValid and returns false. When
            // exactly _MaxAllowedResultSelect rows come back, it returns true and adds nothing.
            // For example, with a cap of 50, 3 rows add up to 3 records and return false, while 50
            // rows add none and return true.
            if (dtResult.Rows.Count != _MaxAllowedResultSelect)
            {
                foreach (DataRow fff in dtResult.Rows)
                {
                    Dictionary<string, object> c = BuildMatchedRecordFromRow(fff, inRequiredColumns, parsermatches);
                    if ((c != null) && IsValid(c, inRow))
                    {
                        FoundRecords.Add(c);
                    }
                }
                return false;
            }

            return true;
        }

        protected virtual Dictionary<string, object> BuildMatchedRecordFromRow(DataRow inRow, DataColumnCollection inBindColumns, Dictionary<string, string> inParserMatches)
        {
            Dictionary<string, object> c = new Dictionary<string, object>();
            Dictionary<string, object> reselectparts = null;
            if (_CompressedField != null)
            {
                // The compressed field is decoded once per row, and its parts are passed to the
                // mapping for every bind column.
                reselectparts = _CompressedField.ExtractFieldValues(inRow[_CompressedField.CompressedFieldName].ToString());
            }
            foreach (DataColumn column in inBindColumns)
            {
                c.Add(column.ColumnName,_BindColumnMappings.GetColumnValue(column.ColumnName, _CompressedField, inRow, reselectparts, inParserMatches));
            }

            return c;
        }
    }

    public class ExpandCandidateMatchWithOutcode : SimpleExpandCandidateMatch
    {
        private string _PostcodeField = "";
        private string _OutcodeField = "";

        public ExpandCandidateMatchWithOutcode(TargetLogic inLogic, int inPickListLevel,
                                     string[] inIDFIelds,
                                     string inPivotTable,
                                     int inMaxAllowed,
                                     CandidateMatchFieldMapping inBindings,
                                     CompressedField inField,
                                     string inOutcodeField,
                                     string inPostcodeField) : base(inLogic, inPickListLevel,
                                                                     inIDFIelds,
                                                                     inPivotTable,
                                                                     inMaxAllowed,
                                                                     inBindings,
                                                                     inField)
        {
            _PostcodeField = inPostcodeField;
            _OutcodeField = inOutcodeField;
        }

        protected override string ExtraClause(DataRow inRow, List<Dictionary<string, object>> FoundRecords, DataColumnCollection inRequiredColumns, OperationContext inContext)
        {
            // An empty outcode restricts pivot rows to those whose postcode is null or an empty
            // string.
            if (string.IsNullOrEmpty(inRow[_OutcodeField].ToString()))
            {
                return "(  ({P}." + _PostcodeField + " IS NULL) OR ({P}." + _PostcodeField + "='')) ";
            }
            else
            {
                // Otherwise the postcode must start with the outcode. Single quotes are doubled,
                // so "O'X" becomes the literal 'O''X%'.
                return Connection.LikeCondition("{P}." + _PostcodeField, "'" + inRow[_OutcodeField].ToString().Replace("'", "''") + "%'",false);
            }
        }

        /// <summary>
        /// This overrides the base method, so the base ExpandItem calls it for each found record.
        /// </summary>
        protected override bool IsValid(Dictionary<string, object> inCandidate, DataRow inRow)
        {
            // Both values are compared as strings after ToString, exactly and case-sensitively.
            // The candidate must have a key named after the outcode field, so that field has to be
            // among the required columns, or the dictionary lookup throws.
            if( inRow[_OutcodeField].ToString() == inCandidate[_OutcodeField].ToString())
            {
                return true;
            }
            else
            {
                return false;
            }
        }
    }
}
