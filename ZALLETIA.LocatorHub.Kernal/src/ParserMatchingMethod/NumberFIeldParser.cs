using System;
using System.Collections.Generic;
using System.Data;
using ZALLETIA.LocatorHub.Framework.Connectivity;
using ZALLETIA.LocatorHub.DataManipulation;
using System.Text.RegularExpressions;

namespace ZALLETIA.LocatorHub.Kernal.ParserMatchingMethod
{
    /// <summary>
    /// The basic number element parser. In the case that a house number is
    /// present in the target database this will match one of the given candidates.
    /// </summary>
    public class NumberFieldParser : Parser
    {
        private string _PivotTable;
        private int _MaxAllowedRecords;
        private string _ExtraSelectResultItemClause = "";
        private ParseValidationCondition[] _Conditions;
        protected CandidateMatchFieldMapping _BindColumnMappings;
        private CompressedField _CompressedField;
        private bool bSetMaxScore;
        protected int _MaxMissingSetCount = -1;
        private List<string> _BreakParsers = new List<string>();
        protected bool _CheckOverVague;
        protected string[] _MissingSet;

        /// <summary>
        /// Pivot Table
        /// </summary>
        public string PivotTable
        {
            set
            {
                _PivotTable = value;
            }
            get
            {
                return _PivotTable;
            }
        }

        /// <summary>
        /// Max allowed candidates
        /// </summary>
        public int MaxAllowedRecords
        {
            set
            {
                _MaxAllowedRecords = value;
            }
            get
            {
                return _MaxAllowedRecords;
            }
        }

        /// <summary>
        /// NumberFieldParser constructor
        /// </summary>
        /// <param name="inTrace">Diagnostic trace instance</param>
        /// <param name="inIdentity">Parser identity</param>
        /// <param name="inTargetLogic">Target logic</param>
        /// <param name="inLetter">Letter</param>
        /// <param name="inFieldRelevance">Field relevance factor</param>
        /// <param name="inPivotTableName">Pivot table</param>
        /// <param name="inCompressedFieldDefinition">Compressed field definition</param>
        /// <param name="inFieldBindings">CandidateMatchfieldMappings</param>
        /// <param name="inMaxAllowedRecordSelect">Max allowed throughput</param>
        /// <param name="inConditions">Parser validation conditions</param>
        public NumberFieldParser(ParserDiagnosticTrace inTrace, string inIdentity, TargetLogic inTargetLogic, char inLetter, double inFieldRelevance,
            string inPivotTableName, CompressedField inCompressedFieldDefinition, CandidateMatchFieldMapping inFieldBindings, int inMaxAllowedRecordSelect, ParseValidationCondition[] inConditions)
            : base(inIdentity, inTargetLogic, inLetter, inFieldRelevance, inTrace)
        {
            _PivotTable = inPivotTableName;
            _MaxAllowedRecords = inMaxAllowedRecordSelect;
            _CompressedField = inCompressedFieldDefinition;
            _BindColumnMappings = inFieldBindings;
            _Conditions = inConditions;
        }

        /// <summary>
        /// NumberFieldParser constructor
        /// </summary>
        /// <param name="inTrace">Diagnostic trace instance</param>
        /// <param name="inIdentity">Parser identity</param>
        /// <param name="inTargetLogic">Target logic</param>
        /// <param name="inLetter">Letter</param>
        /// <param name="inFieldRelevance">Field relevance factor</param>
        /// <param name="inPivotTableName">Pivot table</param>
        /// <param name="inCompressedFieldDefinition">Compressed field definition</param>
        /// <param name="inFieldBindings">CandidateMatchfieldMappings</param>
        /// <param name="inMaxAllowedRecordSelect">Max allowed throughput</param>
        /// <param name="inConditions">Parser validation conditions</param>
        /// <param name="inSetMaxScore">If true, pushed elements get a max score of 100</param>
        public NumberFieldParser(ParserDiagnosticTrace inTrace, string inIdentity, TargetLogic inTargetLogic, char inLetter, double inFieldRelevance,
            string inPivotTableName, CompressedField inCompressedFieldDefinition, CandidateMatchFieldMapping inFieldBindings, int inMaxAllowedRecordSelect, ParseValidationCondition[] inConditions, bool inSetMaxScore)
            : base(inIdentity, inTargetLogic, inLetter, inFieldRelevance, inTrace)
        {
            _PivotTable = inPivotTableName;
            _MaxAllowedRecords = inMaxAllowedRecordSelect;
            _CompressedField = inCompressedFieldDefinition;
            _BindColumnMappings = inFieldBindings;
            _Conditions = inConditions;
            bSetMaxScore = inSetMaxScore;
        }

        /// <summary>
        /// Gets or sets an extra query constraint on the ExpandItemAsResult final query.
        /// </summary>
        public string ExtraSelectResultItemClause
        {
            set
            {
                _ExtraSelectResultItemClause = value;
            }
            get
            {
                return _ExtraSelectResultItemClause;
            }
        }

        /// <summary>
        /// Enables the over-vague check: if the parse string contains none of inMissingSet, the candidate set
        /// must have fewer than inMaxAllowedSelect records.
        /// </summary>
        /// <param name="inMaxAllowedSelect"></param>
        /// <param name="inMissingSet"></param>
        public void SetOverVagueQueryCheck(int inMaxAllowedSelect, string[] inMissingSet)
        {
            _CheckOverVague = true;
            _MissingSet = inMissingSet;
            _MaxMissingSetCount = inMaxAllowedSelect;
        }

        /// <summary>
        /// Indicates that if the tring is found to the left of a number element
        /// this parser will not match it.
        /// </summary>
        /// <param name="inBreakParsers">String to look for</param>
        public void SetNotAllowedAfterCondition(string[] inBreakParsers)
        {
            _BreakParsers = new List<string>(inBreakParsers);
        }

        /// <summary>
        /// Pushes a number element onto the parser stack for the house number style words
        /// found before any break word.
        /// </summary>
        /// <param name="MatchString"></param>
        /// <param name="inParentElement"></param>
        /// <param name="inCurrentParserStack"></param>
        /// <param name="inContext"></param>
        public override void Parse(string MatchString, StackElement inParentElement, Stack<StackElement> inCurrentParserStack, OperationContext inContext)
        {
            string s = inParentElement.NextParseString;
            string[] spl;
            string NewParsedText, TextToProcess;
            bool FoundBrk;
            StackElement NewElement;
            bool valid;

            // Words are separated by single spaces only, so double spaces produce empty words,
            // which IsHouseNumberStyle rejects.
            spl = s.Split(' ');
            NewParsedText = "";
            TextToProcess = "";
            FoundBrk = false;
            foreach (string word in spl)
            {
                // Once a break word is seen, no later word is taken as a number, including the
                // break word itself.
                if (_BreakParsers.Contains(word))
                {
                    FoundBrk = true;
                }
                if (NewParsedText.Length > 0)
                {
                    NewParsedText += " ";
                }
                // Each number word is replaced by "@@" plus the parser letter, e.g. "12 HIGH ST 4"
                // with letter N gives "@@N HIGH ST @@N" and numbers "12,4".
                if (IsHouseNumberStyle(word) && !FoundBrk)
                {
                    if (TextToProcess.Length > 0)
                    {
                        TextToProcess += ",";
                    }
                    TextToProcess += word;
                    NewParsedText += "@@" + ParserLetter;
                }
                else
                {
                    NewParsedText += word;
                }
            }

            // No element is pushed when the text holds no number-style word before a break word.
            if (TextToProcess.Length > 0)
            {
                NewElement = new StackElement(NewParsedText, TextToProcess, true, true, inParentElement, "", this);
                valid = true;
                // All conditions must pass; the first failing one rejects the element.
                if (_Conditions != null)
                {
                    foreach (ParseValidationCondition c in _Conditions)
                    {
                        if (!c.IsValidEntry(NewElement))
                        {
                            valid = false;
                            break;
                        }
                    }
                }
                if (valid)
                {
                    inCurrentParserStack.Push(NewElement);
                    // The relevance is set after the push; the element on the stack is the same
                    // object so this still takes effect.
                    NewElement.MaxScore = FieldRelevance;

                    if (bSetMaxScore)
                    {
                        // Max score 100 overrides the relevance factor when requested.
                        NewElement.MaxScore = 100;
                    }
                    if (LastTrace != null)
                    {
                        LastTrace.StackEntryAdded(NewElement);
                    }
                }

            }

        }

        /// <summary>
        /// Gets the parse conditions of this element parser.
        /// </summary>
        protected ParseValidationCondition[] ParserValidationConditions
        {
            set
            {
                _Conditions = value;
            }
            get
            {
                return _Conditions;
            }
        }

        /// <summary>
        /// Determines if a given word is a housenumber style word: digits only, except that the last character
        /// may be any character. A single non-digit character returns FALSE.
        /// </summary>
        /// <param name="theword">Parsed string token</param>
        /// <returns>True if HouseNumber, False if not housenumber</returns>
        private bool IsHouseNumberStyle(string theword)
        {
            if (string.IsNullOrEmpty(theword))
            {
                return false;
            }
            // Only the last character may be a non-digit, so "15A" passes and "A15" fails.
            for (int inCounter = 0; inCounter <= theword.Length - 1; inCounter++)
            {
                if (!char.IsDigit(theword[inCounter]))
                {
                    if (inCounter != theword.Length - 1)
                    {
                        return false;
                    }
                }
            }
            // A lone letter would pass the loop as a last character, so it is rejected here; "7"
            // passes.
            if (theword.Length == 1 && !char.IsDigit(theword[0]))
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Expands the number element into the candidate result set. A count query is run first and then the
        /// full query, or a cached similar query result is filtered against the parses of the stack. Found
        /// records are added to FoundRecords.
        /// </summary>
        /// <param name="inItem"></param>
        /// <param name="inContext"></param>
        /// <param name="FoundRecords"></param>
        /// <param name="inRequiredColumns">Columns to return.</param>
        /// <returns>True if the candidate set is too large, otherwise false</returns>
        public override bool ExpandItemAsResult(StackElement inItem, OperationContext inContext, List<Dictionary<string, object>> FoundRecords, DataColumnCollection inRequiredColumns)
        {
            // {P}, {L} and {NEWPIVOT} are placeholders resolved after the WHERE clause is built,
            // so parent conditions can rename their own aliases first.
            string SQL = "SELECT " + Connection.MaxRecordClause(_MaxAllowedRecords, MaxRecordClausePosition.FollowingSelectStatement, false) + " " + _BindColumnMappings.FieldSelectionList("{P}") + " FROM " + Connection.TableShortCut(_PivotTable, "{P}") + " " + _BindColumnMappings.ConstructInnerJoins("{P}", Connection) + " ";
            string CheckerSQL = "SELECT COUNT(1) FROM " + Connection.TableShortCut(_PivotTable, "{P}") + " ";
            if (Connection.TypeOfConnection == ConnectionType.Oracle)
            {
                // For Oracle the checker selects rows and is wrapped in a COUNT later, so the row
                // limit applies before counting.
                CheckerSQL = "SELECT 1 FROM " + Connection.TableShortCut(_PivotTable, "{P}") + " ";
            }
            string WhereClause = "";
            string ConditionForAll = "";
            Dictionary<string, string> ParserMatch = new Dictionary<string, string>();
            List<StackElement> ParsesForCondition;
            StackElement PickList;
            string ParseNumber;
            //using a NEW alias for each table added - in this case all the non leaf nodes previously used for the expander.
            string JoinTable = "C";
            DataTable NumberFields;
            string AreaMatch;
            string[] PossibleMatch1;
            ParsesForCondition = new List<StackElement>();
            ParseNumber = inItem.CurrentMatchString;
            PossibleMatch1 = ParseNumber.Split(',');
            AreaMatch = "";
            foreach (string NumberElement in PossibleMatch1)
            {
                // Quotes are doubled so the number text cannot end the SQL string literal.
                string SafeNumber = NumberElement.Replace("'", "''");
                // Each number is searched for as ",n," inside NUMPATTERN, so "5" does not match
                // within "15"; any one number is enough.
                AreaMatch += (AreaMatch == "" ? "" : " OR ") + (Connection.TypeOfConnection == ConnectionType.SqlLite ? "(CHARINDEX('," + SafeNumber + ",',{P}.NUMPATTERN) > 0)" :
                    "(" + Connection.FunctionExpansion(FunctionConversion.InStr, "{P}.NUMPATTERN", "'," + SafeNumber + ",'") + ">0)");
            }
            AreaMatch = "(" + AreaMatch + ")";

            //# Lets hydrate the parses back to a WHERE clause.
            PickList = inItem.Parent;


            // Walks up from the parent to the root, turning each expanded element with match text
            // into a condition.
            while (PickList != null)
            {
                if (PickList.HasBeenExpanded && !string.IsNullOrEmpty(PickList.CurrentMatchString))
                {
                    ParsesForCondition.Add(PickList);
                    // Low content elements are still kept for filtering cached rows, but add no
                    // SQL condition.
                    if (!PickList.IsLowContentElement)
                    {
                        if (!PickList.OwnerParser.RequiresClauseBuilding)
                        {
                            // Each condition gets its own alias prefix CC, CCC and so on, so
                            // aliases from different parents do not collide; {NEWPIVOT} is kept
                            // linked to the main pivot.
                            JoinTable += "C";
                            if (!string.IsNullOrEmpty(ConditionForAll))
                            {
                                ConditionForAll += " AND ";
                            }
                            ConditionForAll += PickList.SelectCondition.Replace("{L}", JoinTable + "L").Replace("{P}", JoinTable + "P").Replace("{NEWPIVOT}", "{P}");
                        }
                        else
                        {
                            string valu = PickList.OwnerParser.BuildReselectClause(inItem, PickList, TypeOfReselectClause.ClauseUsedWhilstSelectingResult);
                            if (!string.IsNullOrEmpty(valu))
                            {
                                JoinTable += "C";
                                if (!string.IsNullOrEmpty(ConditionForAll))
                                {
                                    ConditionForAll += " AND ";
                                }
                                ConditionForAll += valu.Replace("{L}", JoinTable + "L").Replace("{P}", JoinTable + "P").Replace("{NEWPIVOT}", "{P}");
                            }
                        }
                    }
                }
                PickList = PickList.Parent;
            }
            // If no parent added a condition, "1=1" stands in for it so the SQL stays valid.
            WhereClause += "WHERE " + AreaMatch + " AND (" + (string.IsNullOrEmpty(ConditionForAll) ? "1=1" : ConditionForAll) + ") " + (string.IsNullOrEmpty(_ExtraSelectResultItemClause) ? "" : " AND " + _ExtraSelectResultItemClause + " ") + " " + Connection.MaxRecordClause(_MaxAllowedRecords, MaxRecordClausePosition.WhereClause, true);
            SQL += WhereClause;
            SQL = SQL.Replace("{P}", "P").Replace("{L}", "L").Replace("{NEWPIVOT}", "P");

            // The over-vague check runs only when the remaining parse text contains none of the
            // missing-set words.
            if (_CheckOverVague && !Framework.Text.TextAlgorithm.ContainsAny(inItem.NextParseString, _MissingSet))
            {
                //Count the candidates without the number condition - too many means the query is over vague.
                string CountMissValues = CheckerSQL + " WHERE (" + (string.IsNullOrEmpty(ConditionForAll) ? "1=1" : ConditionForAll) + ") " + (string.IsNullOrEmpty(_ExtraSelectResultItemClause) ? "" : " AND " + _ExtraSelectResultItemClause + " ") + " " + Connection.MaxRecordClause(this._MaxMissingSetCount, MaxRecordClausePosition.WhereClause, true);
                CountMissValues = CountMissValues.Replace("{P}", "P").Replace("{L}", "L").Replace("{NEWPIVOT}", "P");
                DataTable CountMissValuesQueryResult = Target.CachingConnection.ExecuteDataTable(CountMissValues);

                // At the limit the count is capped by the row limit clause, so reaching it means
                // there are at least that many candidates without the number.
                if (Convert.ToInt32(CountMissValuesQueryResult.Rows[0][0]) >= _MaxMissingSetCount)
                {
                    //OverVague!!
                    return true;
                }
            }

            // The checker reuses the full WHERE clause including the row limit, so the count can
            // be at most _MaxAllowedRecords.
            CheckerSQL += WhereClause;


            CheckerSQL = CheckerSQL.Replace("{P}", "P").Replace("{L}", "L").Replace("{NEWPIVOT}", "P");

            if (Connection.TypeOfConnection == ConnectionType.Oracle)
            {
                CheckerSQL = String.Format("SELECT COUNT(1) FROM({0})", CheckerSQL);
            }


            // A cached result for a similar query avoids both database queries.
            DataTable DerivedDataCountQueryResult = inContext.SimilarQueryManager.FindCloseQuery(inItem, "RESULTLOOKUP:");

            if (DerivedDataCountQueryResult == null)
            {

                NumberFields = Target.CachingConnection.ExecuteDataTable(CheckerSQL);

                // A count equal to the limit means the limit was hit and the set is too large; the
                // caller gets true.
                if (Convert.ToInt32(NumberFields.Rows[0][0]) == _MaxAllowedRecords)
                {
                    return true;
                }

                if (Convert.ToInt32(NumberFields.Rows[0][0]) == 0)
                {
                    // An empty count is cached as null and the branch marked dead so later similar
                    // items skip it.
                    inContext.SimilarQueryManager.AddSimilarQuery(inItem, null, "RESULTLOOKUP:");
                    inContext.DeadEndQueryManager.AddDeadEndBranch(inItem);
                    return false;
                }
                NumberFields = Target.CachingConnection.ExecuteDataTable(SQL);
            }
            else
            {
                //Filter the cached result against the parses of this stack.

                NumberFields = DerivedDataCountQueryResult;
                // Cached tables may lack the match type column; it is added with 0 so rows share
                // the schema.
                if (!NumberFields.Columns.Contains("___LOCATOR__TYPEOFMATCH"))
                {
                    NumberFields.Columns.Add("___LOCATOR__TYPEOFMATCH", typeof(int));
                    foreach (DataRow DR in NumberFields.Rows)
                    {
                        DR["___LOCATOR__TYPEOFMATCH"] = 0;
                    }
                }
				// Clone copies only the schema; rows that pass are copied in so the cached table
				// is left unchanged.
				DataTable NumberFieldsFiltered = NumberFields.Clone();
				NumberFieldsFiltered.Clear();
                foreach (DataRow DR in NumberFields.Rows)
                {
                    bool Conforms = true;
                    string Parsed = inItem.NextParseString;
                    foreach (StackElement SE in ParsesForCondition)
                    {
                        // Parsed is passed by ref and rewritten by each scorer; each row starts
                        // again from the item's parse text.
                        if (SE.OwnerParser.StackElementScore(SE, DR, ref Parsed) <= 0)
                        {
                            Conforms = false;
                            break;
                        }
                    }
                    if (Conforms)
                    {
                        NumberFieldsFiltered.Rows.Add(DR.ItemArray);                        
                    }

                }
				NumberFields = NumberFieldsFiltered;
                if (LastTrace != null)
                {
                    LastTrace.UsedDerivedDatabaseQuery(SQL, NumberFields.Rows.Count);
                }
            }

            if (NumberFields.Rows.Count == 0)
            {
                inContext.SimilarQueryManager.AddSimilarQuery(inItem, NumberFields, "RESULTLOOKUP:");
                inContext.DeadEndQueryManager.AddDeadEndBranch(inItem);
                return false;
            }
            else
            {
                // A result of exactly the limit is treated as truncated, returning true without
                // adding records or caching.
                if (NumberFields.Rows.Count != _MaxAllowedRecords)
                {
                    // Only complete results are cached, so later similar lookups do not reuse a
                    // truncated set.
                    inContext.SimilarQueryManager.AddSimilarQuery(inItem, NumberFields, "RESULTLOOKUP:");
                    foreach (DataRow ResultItem in NumberFields.Rows)
                    {
                        Dictionary<string, object> FoundItem = BuildMatchedRecordFromRow(ResultItem, inRequiredColumns, ParserMatch);
                        if (FoundItem != null)
                        {
                            FoundRecords.Add(FoundItem);
                        }
                    }
                    return false;
                }
                return true;
            }
        }

        /// <summary>
        /// Builds a matched record from a given datarow
        /// </summary>
        protected virtual Dictionary<string, object> BuildMatchedRecordFromRow(DataRow inRow, DataColumnCollection inBindColumns, Dictionary<string, string> inParserMatches)
        {
            Dictionary<string, object> CurrentMatch = new Dictionary<string, object>();
            Dictionary<string, object> compressedvalues = null;
            if (_CompressedField != null)
            {
                // A missing compressed column leaves the values null, which GetColumnValue treats
                // as reading from the row.
                if (inRow.Table.Columns[_CompressedField.CompressedFieldName] == null)
                {
                    compressedvalues = null;
                }
                else
                {
                    compressedvalues = _CompressedField.ExtractFieldValues(inRow[_CompressedField.CompressedFieldName].ToString());
                }
            }
            foreach (DataColumn col in inBindColumns)
            {
                // Every required column gets an entry, DBNull when unmapped; a duplicate column
                // name would throw.
                CurrentMatch.Add(col.ColumnName, _BindColumnMappings.GetColumnValue(col.ColumnName, _CompressedField, inRow, compressedvalues, inParserMatches));
            }
            return CurrentMatch;
        }

        /// <summary>
        /// Scores the number element: 100 if a number is matched, 80 if the number only matched a sub-address
        /// (e.g. 15A) of the candidate, and 0 if no number is matched.
        /// </summary>
        /// <param name="inItem"></param>
        /// <param name="vals"></param>
        /// <param name="CurrentParsedEntry"></param>
        /// <returns></returns>
        public override double StackElementScore(StackElement inItem, Dictionary<string, object> vals, ref string CurrentParsedEntry)
        {
            string NumberPattern;
            string[] numberset;
            List<string> remaind;
            string v;
            string FinalParsedText;
            string[] spl;
            int MatchCounter;

            numberset = inItem.CurrentMatchString.Split(',');
            remaind = new List<string>(numberset);

            NumberPattern = vals["NUMPATTERN"].ToString();
            if (!string.IsNullOrEmpty(NumberPattern))
            {
                // NUMPATTERN is groups separated by ":" with an optional trailing ":" and an
                // optional leading comma per group.
                if (NumberPattern.EndsWith(":"))
                {
                    NumberPattern = NumberPattern.Substring(0, NumberPattern.Length - 1);
                }
                string[] Matches = NumberPattern.Split(':');
                foreach (string matchset in Matches)
                {
                    string trimmedset = matchset;
                    if (trimmedset.StartsWith(","))
                    {
                        trimmedset = trimmedset.Substring(1);
                    }
                    string[] intmatchset = trimmedset.Split(',');
                    // Values are read in pairs; the second of a pair is preferred over the first,
                    // and each number matched removes only one occurrence. An odd count makes x +
                    // 1 run past the end.
                    for (int x = 0; x <= intmatchset.Length - 1; x += 2)
                    {
                        if (remaind.Contains(intmatchset[x + 1]))
                        {
                            remaind.Remove(intmatchset[x + 1]);
                        }
                        else if (remaind.Contains(intmatchset[x]))
                        {
                            remaind.Remove(intmatchset[x]);
                        }
                        if (remaind.Count == 0)
                        {
                            break;
                        }
                    }
                }
            }

            v = CurrentParsedEntry;
            spl = v.Split(' ');
            FinalParsedText = "";
            // Number of parsed numbers found in the candidate; for numbers "12,4" with only 12
            // found this is 1.
            MatchCounter = numberset.Length - remaind.Count;
            foreach (string word in spl)
            {
                if (word != ("@@" + ParserLetter))
                {
                    if (FinalParsedText.Length > 0)
                    {
                        FinalParsedText += " ";
                    }
                    FinalParsedText += word;
                }
                else
                {
                    // Once matched numbers are used up, remaining "@@" markers for this parser
                    // become "@@NOTMATCHED", so a later parse can see they were not matched.
                    if (MatchCounter == 0 && word == ("@@" + ParserLetter))
                    {
                        if (FinalParsedText.Length > 0)
                        {
                            FinalParsedText += " ";
                        }
                        FinalParsedText += "@@NOTMATCHED";
                    }
                    else if (word == ("@@" + ParserLetter) && MatchCounter > 0)
                    {
                        MatchCounter -= 1;
                        if (FinalParsedText.Length > 0)
                        {
                            FinalParsedText += " ";
                        }
                        FinalParsedText += word;
                    }
                }
            }
            CurrentParsedEntry = FinalParsedText;

            // Any marker kept means at least one number matched; otherwise the score is 0.
            if (FinalParsedText.Contains("@@" + this.ParserLetter + ""))
            {
                Regex r1 = new Regex("(?<num>[0-9]{1,4})[A-Z]{1}", RegexOptions.IgnoreCase);
                Match r1_match = r1.Match(NumberPattern);
                if (r1_match.Success)
                {
                    // The parsed number must be a plain number equal to the numeric part of a
                    // lettered pattern entry, e.g. parsed 15 against a pattern containing 15A.
                    Regex r2 = new Regex("(?<num>[0-9]{1,4})(?![A-Z]{1})", RegexOptions.IgnoreCase);
                    Match r2_match = r2.Match(inItem.CurrentMatchString);
                    if (r2_match.Success && r2_match.Groups["num"].Value.Equals(r1_match.Groups["num"].Value))
                    {
                        // If the pattern also holds the number as its own entry beside the
                        // lettered one, the exact match keeps 100.
                        if (!Regex.IsMatch(NumberPattern, "<num>,,<num>[A-Z]{1},<num>".Replace("<num>", r2_match.Groups["num"].Value), RegexOptions.IgnoreCase))
                        {
                            //A match to a sub-address (e.g. 15A) for the number 15 scores less than an exact match.
                            return 80;
                        }
                    }
                }

                return 100;
            }
            return 0;
        }
    }
}
