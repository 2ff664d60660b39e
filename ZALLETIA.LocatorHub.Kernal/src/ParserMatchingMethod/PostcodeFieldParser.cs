/*
 * Finds postcode-shaped words in a free-text query and turns them into parse-stack candidates that
 * are checked against a pivot table. Parse pushes one candidate for each form it recognises, with
 * the postcode words replaced by a "@@" plus parser-letter placeholder, and then a terminal
 * handle. ExpandItem runs a one-row query to confirm the postcode exists and stores its SQL
 * condition. ExpandItemAsResult joins the conditions of the element and its ancestors into a
 * capped select, then either collects the rows or asks the caller to descend further. SQL is built
 * with {P}, {L} and {NEWPIVOT} placeholders, and each stage rewrites them into concrete aliases.
 */
using System;
using System.Collections.Generic;
using System.Data;
using ZALLETIA.LocatorHub.Framework.Connectivity;

namespace ZALLETIA.LocatorHub.Kernal.ParserMatchingMethod
{
    /// <summary>
    /// RequiresClauseBuilding returns true, so when elements of this parser sit in a result chain,
    /// ExpandItemAsResult takes their conditions from BuildReselectClause instead of using
    /// SelectCondition directly.
    /// </summary>
    public class PostcodeFieldParser : Parser
    {
        /// <summary>
        /// Default row cap for ExpandItemAsResult. A result set that reaches exactly this many rows
        /// is treated as truncated, and the caller is told to descend.
        /// </summary>
        public const int RecommendedMaxAllowedResultSelect = 2500;

        /// <summary>
        /// Checked in order by ExpandItem and ExpandItemAsResult. When null, no termination checks
        /// run and expanded elements are simply pushed back to continue.
        /// </summary>
        IsFullyMatchedCondition[] _CheckTerminationConditions;
        string _PivotTable;
        int    _MaxAllowedResultSelect;
        string _PivotIDField;
        /// <summary>
        /// Supplies the select list, the joins and the per-column values for result records.
        /// </summary>
        CandidateMatchFieldMapping _BindColumnMappings;
        /// <summary>
        /// When set, a packed column is unpacked once per row in BuildMatchedRecordFromRow before
        /// the bound columns are filled.
        /// </summary>
        CompressedField            _CompressedField;
        /// <summary>
        /// Templates keyed by "@@" plus the root parser letter and the clause purpose.
        /// BuildReselectClause fills in the postcode condition.
        /// </summary>
        ReSelectionClauseLookup _SubClauseCondition;
        /// <summary>
        /// When non-empty, ANDed after the built where clause in ExpandItemAsResult.
        /// </summary>
        string _ExtraSelectResultItemClause = "";
        public PostcodeFieldParser(ParserDiagnosticTrace inTrace, string inIdentity, TargetLogic inTargetLogic, char inLetter,
                                   IsFullyMatchedCondition[]  inCheckTerminationConditions, double inFieldRelevance,
                                   CompressedField inCompressedFieldDefinition, CandidateMatchFieldMapping inFieldBindings,
                                   string inPivotTable, String inPivotIDField,ReSelectionClauseLookup inReselectionClauses)
            : base(inIdentity, inTargetLogic, inLetter, inFieldRelevance, inTrace)
        {
            // Starts at the recommended cap. MaxResultSelection can change it before results are
            // selected.
            _MaxAllowedResultSelect = RecommendedMaxAllowedResultSelect;
            _PivotTable = inPivotTable;
            _CheckTerminationConditions = inCheckTerminationConditions;
            _CompressedField            = inCompressedFieldDefinition;
            _BindColumnMappings = inFieldBindings;
            _PivotIDField = inPivotIDField;
            _SubClauseCondition = inReselectionClauses;
        }

        public string ExtraSelectResultItemClause
        {
            get { return _ExtraSelectResultItemClause; }
            set { _ExtraSelectResultItemClause = value; }
        }
        public int MaxResultSelection
        {
            get
            {
                return _MaxAllowedResultSelect;
            }
            set
            {
                _MaxAllowedResultSelect = value;
            }
        }

        /// <summary>
        /// Each word is tested against two-word, compact single-word and outward-only shapes. Every
        /// hit adds a candidate, so one query can yield several alternative candidates for the
        /// parser stack to try.
        /// </summary>
        public override void Parse(string MatchString, StackElement inParentElement, Stack<StackElement> inCurrentParserStack,OperationContext inContext)
        {
            List<StackElement> InsertElements = new List<StackElement>();

            string  Postcode          = MatchString;
            // Splitting on single spaces means a double space gives an empty word. No pattern
            // matches an empty word, so it is skipped.
            string[] QueryTextWords    = Postcode.Split(' ');
            int CountWords             = QueryTextWords.Length;

            for (int i = 0; i < CountWords; i++)
            {
                // The two-word test needs a following word, so it never runs for the last word.
                if (i < CountWords - 1)
                {
                    // Strict form: a 2–4 character outward part followed by a digit and two
                    // capitals. For example, "AB1" then "2CD" yields the postcode "AB1 2CD", which
                    // consumes both words.
                    if ((System.Text.RegularExpressions.Regex.IsMatch(QueryTextWords[i], @"^[A-Z][A-Z0-9][A-Z0-9]$|^[A-Z][A-Z][A-Z0-9][A-Za-z0-9]$|^[A-Z][A-Z0-9]$")) 
                     && (System.Text.RegularExpressions.Regex.IsMatch(QueryTextWords[i + 1], @"^[0-9][A-Z][A-Z]$")))
                    {
                        MakeMatchElement(InsertElements, inParentElement, QueryTextWords, i, 2, QueryTextWords[i] + " " + QueryTextWords[i + 1]);
                    }
                    else if ((System.Text.RegularExpressions.Regex.IsMatch(QueryTextWords[i], @"^[A-Z\?\*][A-Z0-9\?\*][A-Z0-9\?\*]$|^[A-Z\?\*][A-Z\?\*][A-Z0-9\?\*][A-Za-z0-9\?\*]$|^[A-Z\?\*][A-Z0-9\?\*]$"))
                     && (System.Text.RegularExpressions.Regex.IsMatch(QueryTextWords[i + 1], @"^[0-9\?\*][A-Z\?\*][A-Z\?\*]$")))
                    {
                        // Same two-word form, but with * or ? allowed in any position, e.g. "A?1
                        // 2C*". The wildcards stay in the text and become LIKE wildcards in
                        // BuildPostcodeClause.
                        MakeMatchElement(InsertElements, inParentElement, QueryTextWords, i, 2, QueryTextWords[i] + " " + QueryTextWords[i + 1]);
                    }

                }

                // A compact word is split so that its last three characters form the inward part:
                // "AB1C2DE" gives "AB1C 2DE", "AB12CD" gives "AB1 2CD" and "A12CD" gives "A1 2CD".
                // Each single-word branch ends with continue, so only the first shape that matches
                // is used.
                if (System.Text.RegularExpressions.Regex.IsMatch(QueryTextWords[i], @"^[A-Z][A-Z][A-Z0-9][A-Z0-9][0-9][A-Z][A-Z]$"))
                {
                    MakeMatchElement(InsertElements, inParentElement, QueryTextWords, i, 1, QueryTextWords[i].Substring(0,4)+" "+QueryTextWords[i].Substring(4,3));
                    continue;
                }
                else if (System.Text.RegularExpressions.Regex.IsMatch(QueryTextWords[i], @"^[A-Z][A-Z0-9][A-Z0-9][0-9][A-Z][A-Z]$"))
                {
                    MakeMatchElement(InsertElements, inParentElement, QueryTextWords, i, 1, QueryTextWords[i].Substring(0, 3) + " " + QueryTextWords[i].Substring(3, 3));
                    continue;
                }
                else if (System.Text.RegularExpressions.Regex.IsMatch(QueryTextWords[i], @"^[A-Z][A-Z0-9][0-9][A-Z][A-Z]$"))
                {
                    MakeMatchElement(InsertElements, inParentElement, QueryTextWords, i, 1, QueryTextWords[i].Substring(0, 2) + " " + QueryTextWords[i].Substring(2, 3));
                    continue;
                }
                else if (System.Text.RegularExpressions.Regex.IsMatch(QueryTextWords[i], @"^[A-Z/*/?][A-Z/*/?][A-Z0-9/*/?][A-Z0-9/*/?][0-9/*/?][A-Z/*/?][A-Z/*/?]$"))
                {
                    MakeMatchElement(InsertElements, inParentElement, QueryTextWords, i, 1, QueryTextWords[i].Substring(0, 4) + " " + QueryTextWords[i].Substring(4, 3));
                    continue;
                }
                else if (System.Text.RegularExpressions.Regex.IsMatch(QueryTextWords[i], @"^[A-Z/*/?][A-Z0-9/*/?][A-Z0-9/*/?][0-9/*/?][A-Z/*/?][A-Z/*/?]$"))
                {
                    MakeMatchElement(InsertElements, inParentElement, QueryTextWords, i, 1, QueryTextWords[i].Substring(0, 3) + " " + QueryTextWords[i].Substring(3, 3));
                    continue;
                }
                else if (System.Text.RegularExpressions.Regex.IsMatch(QueryTextWords[i], @"^[A-Z/*/?][A-Z0-9/*/?][0-9/*/?][A-Z/*/?][A-Z/*/?]$"))
                {
                    MakeMatchElement(InsertElements, inParentElement, QueryTextWords, i, 1, QueryTextWords[i].Substring(0, 2) + " " + QueryTextWords[i].Substring(2, 3));
                    continue;
                }
                else if (System.Text.RegularExpressions.Regex.IsMatch(QueryTextWords[i], @"^[A-Z/*/?][A-Z0-9/*/?][A-Z0-9/*/?][A-Z0-9/*/?]$|^[A-Z/*/?][A-Z0-9/*/?][A-Z]$"))
                {
                    if (i < (CountWords - 1))
                    {
                        // Skipped when the next word is a strict inward part, because the two-word
                        // test above already produced the full postcode for this pair.
                        if (!System.Text.RegularExpressions.Regex.IsMatch(QueryTextWords[i + 1], @"^[0-9][A-Z][A-Z]$"))
                        {
                            MakeMatchElement(InsertElements, inParentElement, QueryTextWords, i, 1, QueryTextWords[i] + " *");
                        }
                    }
                    else
                    {
                        MakeMatchElement(InsertElements, inParentElement, QueryTextWords, i, 1, QueryTextWords[i] + " *");
                    }
                    continue;
                }

                else if (System.Text.RegularExpressions.Regex.IsMatch(QueryTextWords[i], @"^[A-Z/*/?][A-Z0-9/*/?][0-9/*/?]$|^[A-Z/*/?][A-Z0-9/*/?]$"))
                {
                    if (i < (CountWords - 1))
                    {
                        if (!System.Text.RegularExpressions.Regex.IsMatch(QueryTextWords[i + 1], @"^[0-9][A-Z][A-Z]$"))
                        {
                            MakeMatchElement(InsertElements, inParentElement, QueryTextWords, i, 1, QueryTextWords[i] + "$ *");
                        }
                    }
                    else
                    {
                        MakeMatchElement(InsertElements, inParentElement, QueryTextWords, i, 1, QueryTextWords[i] + "$ *");
                    }
                    continue;
                }
            }

            // Candidates are pushed in the order they were found, so the last one found is popped
            // first among them.
            foreach (StackElement ins in InsertElements)
            {
                inCurrentParserStack.Push(ins);
                if (LastTrace != null)
                {
                    LastTrace.StackEntryAdded(ins);
                }
            }

            // Whenever executed, we need to leave an item on the parse stack which marks that we can return
            // at that point. This is because one of a number of postcode elements may have been encountered in the 
            // query term, each can be tested.

            StackElement TerminalHandle = new StackElement(MatchString, "", false, true, inParentElement, "", this);
            // Pushed after all candidates, so it sits on top of the stack and is popped before any
            // of them.
            inCurrentParserStack.Push(TerminalHandle);

            if (LastTrace != null)
            {
                LastTrace.StackEntryAdded(TerminalHandle);
            }
        }

        private void MakeMatchElement(List<StackElement> inElements, StackElement inParentElement , string[] inQueryTextWords, int inPosition, int inNumberWords, string inPostcode)
        {
            // Firstly compute the match string...
            string MatchString = "";
            for (int i = 0; i < inQueryTextWords.Length; i++)
            {
                if (i == inPosition)
                {
                    if (!string.IsNullOrEmpty(MatchString)) { MatchString += " "; }
                    // The placeholder takes the place of the first consumed word.
                    MatchString += "@@" + ParserLetter;
                }
                else if (! ((i >= inPosition) && (i < inPosition +inNumberWords)))
                {
                    // Words outside the consumed range are kept in their original order. Any other
                    // consumed words are dropped.
                    if (!string.IsNullOrEmpty(MatchString)) { MatchString += " "; }
                    MatchString += inQueryTextWords[i];
                }
            }

            StackElement MatchStackElement = new StackElement(MatchString, inPostcode, false, false, inParentElement, "", this);
            inElements.Add(MatchStackElement);
         }

        /// <summary>
        /// Confirms the candidate postcode exists before the branch goes on. Failing branches are
        /// recorded so that identical branches later skip the query.
        /// </summary>
        public override void ExpandItem(StackElement inItem,OperationContext inContext,Stack<StackElement> inCurrentParserStack)
        {
            // A branch already known to return nothing is dropped without touching the database.
            if (inContext.DeadEndQueryManager.IsDeadEndBranch(inItem))
            {
                if (LastTrace != null)
                {
                    LastTrace.StackEntryRemoved(inItem, "DEADEND (NO QUERY NEEDED)");                    
                }
                return;
            }

            // Requests a single row of the constant 1, so the query only tests existence.
            String SelectQuery       = "SELECT "+Connection.MaxRecordClause(1,MaxRecordClausePosition.FollowingSelectStatement,false) +" 1 FROM "+Connection.TableShortCut(_PivotTable,"{P}")+" ";
            string WhereClause       = "";
            List<object>  Arguments  = new List<object>(); // Reserved for future revisions
            WhereClause      = "WHERE "+BuildPostcodeClause(inItem.CurrentMatchString)+Connection.MaxRecordClause(1,MaxRecordClausePosition.WhereClause,true); 
            SelectQuery     += WhereClause;
            // {NEWPIVOT} is mapped to the main pivot alias P, so the condition runs directly
            // against the pivot table.
            SelectQuery      = SelectQuery.Replace("{P}","P").Replace("{L}","L").Replace("{NEWPIVOT}", "P");


            DataTable Reponse = this.Target.CachingConnection.ExecuteDataTable(SelectQuery);

            // No row means this postcode is not in the pivot table. Recording the dead end lets
            // the check at the top return early next time.
            if (Reponse.Rows.Count == 0)
            {
                // No input, FAILED in this branch
                if (LastTrace != null)
                {
                    LastTrace.StackEntryRemoved(inItem, "DEADEND");
                }
                inContext.DeadEndQueryManager.AddDeadEndBranch(inItem);
                return;
            }

            StackElement ReplacementElement = inItem.Clone();
            // SelectCondition is stored with {NEWPIVOT} still unresolved, so ExpandItemAsResult
            // and BuildReselectClause can bind it to whichever alias they need.
            ReplacementElement.SelectCondition = BuildPostcodeClause(inItem.CurrentMatchString);
            // Only expanded elements with a match string add to the where clause in
            // ExpandItemAsResult.
            ReplacementElement.HasBeenExpanded = true;
            
            if (_CheckTerminationConditions != null)
            {
                bool Matched = false;
                // Conditions are tried in array order. The first one that is too vague, or that
                // reports a full match, decides what is pushed.
                foreach (IsFullyMatchedCondition Condition in _CheckTerminationConditions)
                {
                    if ((Condition.EvaluateAsTooVague)||(Condition.IsFullyMatched(ReplacementElement)))
                    {
                        if (Condition.ContinueParsingEntry(ReplacementElement))
                        {
                            // The open branch goes underneath and a fully matched copy goes on
                            // top. The copy is popped first, and parsing can still continue from
                            // the open branch afterwards.
                            inCurrentParserStack.Push(ReplacementElement);
							StackElement Terminator = ReplacementElement.Clone();
							Terminator.IsFullyMatched = true;
							inCurrentParserStack.Push(Terminator);
                        }
                        else
                        {
                            // No further parsing from this entry, so the element itself is marked
                            // fully matched.
                            ReplacementElement.IsFullyMatched = true;
                            inCurrentParserStack.Push(ReplacementElement);
                            
                        }
                        Matched = true;
                        break; // We always stop at the first match
                    }

                }

                if (!Matched)
                {
                    // No condition applied, so the element goes back on the stack to keep parsing.
                    inCurrentParserStack.Push(ReplacementElement);
                    return;
                }
            }
            else
            {
                inCurrentParserStack.Push(ReplacementElement); // Continue on
            }

        }

        /// <summary>
        /// Expects the text to hold two space-separated parts, as Parse produces them. * becomes %
        /// and ? becomes _ for LIKE. Plain postcodes use an exact IN list that covers the
        /// single-space, double-space and no-space forms of the stored value.
        /// </summary>
        private string BuildPostcodeClause(string inPostcode)
        {
            inPostcode = inPostcode.Replace('*', '%');
            inPostcode = inPostcode.Replace('?', '_');
            string[] SplitPostCode = inPostcode.Split(' ');
            if (inPostcode.IndexOfAny(new char[] { '%', '_', '$' })>=0)
            {
                // Outward-only candidates from Parse: "AB1$ *" becomes "AB1$ %", giving LIKE
                // "AB1%" with the $ removed.
                if (SplitPostCode[1] == "%")
                {
                    return "( " + Connection.LikeCondition("{NEWPIVOT}.POSTCODE", Connection.SqlStringExpression(SplitPostCode[0].Replace("$", "") + SplitPostCode[1]), false) + ")";
                }
                else
                {
                    // A wildcard inside the inward or outward part: "A?1 2CD" is tried as "A_1
                    // 2CD", "A_1  2CD" and "A_12CD".
                    return "((" + Connection.LikeCondition("{NEWPIVOT}.POSTCODE", Connection.SqlStringExpression(SplitPostCode[0] +" "+ SplitPostCode[1])) +
                             ") OR (" + Connection.LikeCondition("{NEWPIVOT}.POSTCODE", Connection.SqlStringExpression(SplitPostCode[0] + "  " + SplitPostCode[1])) +
                           ") OR (" + Connection.LikeCondition("{NEWPIVOT}.POSTCODE", Connection.SqlStringExpression(SplitPostCode[0] + SplitPostCode[1])) + "))";
                }
            }
            else
            {
                // "AB1 2CD" becomes IN ('AB1 2CD','AB1  2CD','AB12CD') against
                // {NEWPIVOT}.POSTCODE.
                return "({NEWPIVOT}.POSTCODE IN (" + Connection.SqlStringExpression(SplitPostCode[0] + " " + SplitPostCode[1])
                                      + "," + Connection.SqlStringExpression(SplitPostCode[0] + "  " + SplitPostCode[1])
                                      + "," + Connection.SqlStringExpression(SplitPostCode[0] + SplitPostCode[1]) + "))";
            }
        }

        /// <summary>
        /// Returns true when the caller should descend to finer parsing, and false when this branch
        /// is finished, either because it was empty or because all its rows were added to
        /// FoundRecords.
        /// </summary>
        public override bool ExpandItemAsResult(StackElement inItem,OperationContext inContext,List<Dictionary<string,object>> FoundRecords, DataColumnCollection inRequiredColumns)
        {
            if (_CheckTerminationConditions != null)
            {
                foreach (IsFullyMatchedCondition Condition in _CheckTerminationConditions)
                {
                    // Any too-vague condition that the item does not fully match skips the query
                    // and asks for descent.
                    if ((Condition.EvaluateAsTooVague)&&(!Condition.IsFullyMatched(inItem)))
                    {
                        return true;
                    }
                }
            }

            string               SelectQuery        = "SELECT "+Connection.MaxRecordClause(_MaxAllowedResultSelect,MaxRecordClausePosition.FollowingSelectStatement,false) +" " + _BindColumnMappings.FieldSelectionList("{P}") + "  FROM " + Connection.TableShortCut(_PivotTable, "{P}") + " " + _BindColumnMappings.ConstructInnerJoins("{P}", Connection) + " ";
            string CountQuery = "SELECT COUNT(1) FROM " + Connection.TableShortCut(_PivotTable, "{P}") + " ";
            if (Connection.TypeOfConnection == ConnectionType.ESRIAccessGeoDatabase)
            {
                CountQuery = "SELECT 1 FROM " + Connection.TableShortCut(_PivotTable, "{P}") + " ";
            }
            string WhereClause = "";
            string AdditionalWhereSubClause = "";
            Dictionary<string, string> ParserParsedResults = new Dictionary<string, string>();
            List<Object>         Arguments  = new List<object>(); // Reserved for future revisions

            StackElement WhereStackTracker = inItem;
            // Each contributing element gets a longer alias. The first gets "CC", the next "CCC",
            // so {L} becomes "CCL" and {P} becomes "CCP", while {NEWPIVOT} becomes {P} and ends up
            // as the main alias P.
            string CurrentAlias = "C";
            while (WhereStackTracker != null)
            {
                // Only those subqueries which can be translated back into a clause should be added.
                if ((WhereStackTracker.HasBeenExpanded)&&(!string.IsNullOrEmpty(WhereStackTracker.CurrentMatchString)))
                {
                    // For elements whose parser does not need clause building, the condition
                    // stored by its own expansion is reused directly.
                    if (! WhereStackTracker.OwnerParser.RequiresClauseBuilding)
                    {
                        // Normal behavior
                        CurrentAlias += "C"; // No more than 6 joins is acceptable.
                        
                        if (!string.IsNullOrEmpty(WhereClause))
                        {
                            WhereClause += " AND ";
                        }

                        WhereClause += WhereStackTracker.SelectCondition.Replace("{L}", CurrentAlias + "L").Replace("{P}", CurrentAlias + "P").Replace("{NEWPIVOT}", "{P}");
                    }
                    else
                    {
                        // In here we notify that the child element can't directly add to the where clause
                        // So we ask the child element to provide the apropriate form, and whether we should
                        // add that too. This allows constraints across joins to be properly added.
                        string TemporaryClauseBuilder = WhereStackTracker.OwnerParser.BuildReselectClause(inItem,WhereStackTracker,TypeOfReselectClause.ClauseUsedWhilstSelectingResult);
                        if (!string.IsNullOrEmpty(TemporaryClauseBuilder))
                        {
                            CurrentAlias += "C"; // No more than 6 joins is acceptable.
                        
                            if (!string.IsNullOrEmpty(WhereClause))
                            {
                                WhereClause += " AND ";
                            }

                            WhereClause += TemporaryClauseBuilder.Replace("{L}", CurrentAlias + "L").Replace("{P}", CurrentAlias + "P").Replace("{NEWPIVOT}", "{P}");
                        }
                        // We're also going to need the additional clause used when expanding the picked item
                        if (_CheckTerminationConditions!=null)
                        {
                            TemporaryClauseBuilder = WhereStackTracker.OwnerParser.BuildReselectClause(inItem, WhereStackTracker, TypeOfReselectClause.ClauseUsedWhilstExpandingPickedItem);
                            if (!string.IsNullOrEmpty(AdditionalWhereSubClause) && !string.IsNullOrEmpty(TemporaryClauseBuilder))
                            {
                                AdditionalWhereSubClause += " AND ";
                            }
                            AdditionalWhereSubClause += TemporaryClauseBuilder;
                        }

                    }
                }
                // Every element in the chain is recorded under its placeholder, whether it was
                // expanded or not, and the map is passed to the column mappings. Dictionary.Add
                // throws if two elements in the chain share a parser letter.
                ParserParsedResults.Add("@@" + WhereStackTracker.OwnerParser.ParserLetter, WhereStackTracker.CurrentMatchString);
                WhereStackTracker = WhereStackTracker.Parent;
            }

            // The chain's conditions are wrapped in brackets, so the optional extra clause is
            // ANDed with all of them.
            WhereClause = "WHERE (" + WhereClause + ") "
                        + (string.IsNullOrEmpty(_ExtraSelectResultItemClause) ? "" : " AND " + _ExtraSelectResultItemClause + " ")
                        + Connection.MaxRecordClause(_MaxAllowedResultSelect, MaxRecordClausePosition.WhereClause, true);

            SelectQuery +=  WhereClause;
            SelectQuery = SelectQuery.Replace("{P}", "P").Replace("{L}", "L").Replace("{NEWPIVOT}", "P");

            CountQuery  += WhereClause;
            CountQuery  = CountQuery.Replace("{P}", "P").Replace("{L}", "L").Replace("{NEWPIVOT}", "P");
            if (Connection.TypeOfConnection == ConnectionType.ESRIAccessGeoDatabase)
            {
                CountQuery = string.Format("SELECT COUNT(1) FROM({0})", CountQuery);
            }

            DataTable Response = this.Target.CachingConnection.ExecuteDataTable(SelectQuery);

            if (Response.Rows.Count == 0)
            {
                // An empty result is recorded as a similar query, and the branch ends without
                // descending.
                inContext.SimilarQueryManager.AddSimilarQuery(inItem, Response, "RESULTLOOKUP:"); 
                // No results at all were obtained from THIS branch of the query - no point in looking
                // any further down them.
                return false;
            }

            // Fewer rows than the cap means nothing was cut off. With a cap of 2500, 2499 rows are
            // all collected, while exactly 2500 rows lead to descent.
            if (Response.Rows.Count != _MaxAllowedResultSelect)
            {
                if (CanGetFullResultTable)
                {
                    inContext.SimilarQueryManager.AddSimilarQuery(inItem, Response, "RESULTLOOKUP:");
                }
                // In these cases the number of items returned is actually smaller than our cap so we're OK - 
                // we aren't missing any from the cap.
                foreach (DataRow Row in Response.Rows)
                {
                    Dictionary<string, object> MatchedParsedResult = BuildMatchedRecordFromRow(Row, inRequiredColumns, ParserParsedResults);
                    // This class's builder never returns null. The check lets an override drop a
                    // row.
                    if (MatchedParsedResult != null)
                    {
                        FoundRecords.Add(MatchedParsedResult);
                    }
                }
                // No More items will match and no point descending to a lower level and requerying as it is all here!
                return false;
            }

            return true; // Our cap limited so descend
        }

        /// <summary>
        /// Builds one output record holding exactly the columns in inBindColumns. Each value is
        /// resolved by the column mappings from the row, the unpacked fields and the
        /// placeholder-to-text map.
        /// </summary>
        protected virtual Dictionary<string, object> BuildMatchedRecordFromRow(DataRow inRow, DataColumnCollection inBindColumns, Dictionary<string, string> inParserMatches)
        {
            Dictionary<String, Object> MatchedResultRecordField = new Dictionary<string, object>();
            Dictionary<string, object> ExtractedRecord = null;

            if (_CompressedField != null)
            {
                // If the select list left out the packed column, ExtractedRecord stays null and
                // GetColumnValue is called without unpacked values.
                if (inRow.Table.Columns[_CompressedField.CompressedFieldName]==null)
                {
                    // Some answers may not require compressed fields.
                    ExtractedRecord = null;
                }
                else
                {
                    ExtractedRecord = _CompressedField.ExtractFieldValues(inRow[_CompressedField.CompressedFieldName].ToString());
                   
                }
            }

            foreach (DataColumn Column in inBindColumns)
            {
                MatchedResultRecordField.Add(Column.ColumnName, this._BindColumnMappings.GetColumnValue(Column.ColumnName, _CompressedField, inRow, ExtractedRecord, inParserMatches));
            }

            return MatchedResultRecordField;

        }

        /// <summary>
        /// Looks up a template for the root parser letter and purpose, then inserts this element's
        /// SelectCondition at &lt;{POSTCODECONDITION}&gt;. An empty lookup result is returned
        /// unchanged.
        /// </summary>
        public override string BuildReselectClause(StackElement inRootElement, StackElement inClauseElement, TypeOfReselectClause inClausePurpose)
        {
            string RetValue = _SubClauseCondition.GetClause("@@"+inRootElement.OwnerParser.ParserLetter, inClausePurpose);
            if (!string.IsNullOrEmpty(RetValue))
            {
                // The "[[{P}]]" prefix is seven characters long. It binds the postcode condition
                // to the {P} alias that the caller later renames.
                if (RetValue.StartsWith("[[{P}]]"))
                {
                    RetValue = RetValue.Substring(7);
                    RetValue = RetValue.Replace("<{POSTCODECONDITION}>", inClauseElement.SelectCondition.Replace("{NEWPIVOT}", "{P}"));
                }
                else if (RetValue.StartsWith("[[")) // not "{P}" handled above
                {
                    // A "[[name]]" prefix names the alias to use for {NEWPIVOT}. For
                    // "[[X]]...<{POSTCODECONDITION}>", the condition becomes "(X.POSTCODE IN
                    // (...))". The template must contain "]]".
                    RetValue = RetValue.Substring(2);
                    string table = RetValue.Substring(0, RetValue.IndexOf("]]"));
                    RetValue = RetValue.Substring(table.Length + 2);
                    RetValue = RetValue.Replace("<{POSTCODECONDITION}>", inClauseElement.SelectCondition.Replace("{NEWPIVOT}", table));
                }
                else
                {
                    // With no prefix, {NEWPIVOT} is left in place, and ExpandItemAsResult maps it
                    // to {P}.
                    RetValue =  RetValue.Replace("<{POSTCODECONDITION}>",inClauseElement.SelectCondition);
                }
            }
            return RetValue;
 
        }
        /// <summary>
        /// Makes result building call BuildReselectClause for this parser's elements instead of
        /// reading their SelectCondition.
        /// </summary>
        public override bool RequiresClauseBuilding
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Scores 100 when the record's postcode fits the candidate and 0 otherwise. The rules
        /// match the SQL that BuildPostcodeClause produced, but are stricter about where the
        /// outward part ends.
        /// </summary>
        public override double StackElementScore(StackElement inItem, Dictionary<string, object> vals,ref string CurrentParsedEntry)
        {
            string[] Test;
            string PostMatchTest;
            string RecordPostcode;
            string[] CurrentPostMatch;
           

            // A non-zero type compares COMPUTED_POSTCODE. Zero compares the full POSTCODE value.
            int AsInt = Convert.ToInt32(vals["___LOCATOR__TYPEOFMATCH"]);
            if (AsInt != 0)
            {
                // The candidate must equal the computed value exactly, ignoring case and
                // surrounding spaces.
                if (vals["COMPUTED_POSTCODE"].ToString().Trim().ToUpper() == inItem.CurrentMatchString.Trim().ToUpper())
                {
                    if (vals["COMPUTED_POSTCODE"].ToString().Trim().ToUpper().Contains("$"))
                    {
                        Test = inItem.CurrentMatchString.Split(' ');
                        string p = Test[0];
                        string p2 = Test[0];
                        p = p.Replace("$", "");
                        p2 = p2.Replace("$", "[A-Z]");
                        // For "AB1$ *", p is "AB1" and p2 is "AB1[A-Z]", giving the pattern
                        // "^AB1$|^AB1[A-Z]$". This accepts a POSTCODE of "AB1" or "AB1C", but not
                        // "AB12".
                        PostMatchTest = "^" + p + "$";
                        PostMatchTest += "|^" + p2 + "$";
                        PostMatchTest = PostMatchTest.Replace("*", "[A-Z0-9]*");
                        PostMatchTest = PostMatchTest.Replace("?", "[A-Z0-9]");

                        if (System.Text.RegularExpressions.Regex.IsMatch(vals["POSTCODE"].ToString().Trim().ToUpper(), PostMatchTest))
                        { return 100.0; }
                        else
                        { return 0; }
                    }
                    return 100.0;
                }
                return 0.0;
            }
            else
            {
                RecordPostcode = vals["POSTCODE"].ToString().Trim().ToUpper();
                CurrentPostMatch = inItem.CurrentMatchString.Split(' ');

                // Any wildcard or $ switches from exact comparison to a regex built over all three
                // spacing forms.
                if (inItem.CurrentMatchString.IndexOfAny(new char[] { '*', '?', '$' }) >= 0)
                {
                    string p = CurrentPostMatch[0];
                    string p2 = CurrentPostMatch[0];
                    if (p.Contains("$"))
                    { p = p.Replace("$", ""); p2 = p2.Replace("$", "[A-Z]"); }
                    // For "AB1$ *", the alternatives are "^AB1 [A-Z0-9]*$" and its variants, plus
                    // the same with "AB1[A-Z]". "AB1 2CD" and "AB1C 2DE" score 100, while "AB12
                    // 3CD", which LIKE "AB1%" also returned, scores 0.
                    PostMatchTest = "^" + p + " " + CurrentPostMatch[1] + "$";
                    PostMatchTest += "|^" + p + "  " + CurrentPostMatch[1] + "$";
                    PostMatchTest += "|^" + p + CurrentPostMatch[1] + "$";
                    if (p2 != p)
                    {
                        PostMatchTest += "|^" + p2 + " " + CurrentPostMatch[1] + "$";
                        PostMatchTest += "|^" + p2 + "  " + CurrentPostMatch[1] + "$";
                        PostMatchTest += "|^" + p2 + CurrentPostMatch[1] + "$";
                    }
                    PostMatchTest = PostMatchTest.Replace("*", "[A-Z0-9]*");
                    PostMatchTest = PostMatchTest.Replace("?", "[A-Z0-9]");

                    if (System.Text.RegularExpressions.Regex.IsMatch(RecordPostcode, PostMatchTest))
                    { return 100; }
                    else
                    { return 0; }
                }
                else
                {
                    // The same three spacing forms as the SQL IN list are accepted.
                    if (RecordPostcode == CurrentPostMatch[0] + " " + CurrentPostMatch[1]) { return 100.0; }
                    else if (RecordPostcode == CurrentPostMatch[0] + "  " + CurrentPostMatch[1]) { return 100.0; }
                    else if (RecordPostcode == CurrentPostMatch[0] + CurrentPostMatch[1]) { return 100.0; }
                    else { return 0; }
                }
            }
        }

        /// <summary>
        /// Same scoring rules as the dictionary overload, reading the values from a DataRow.
        /// </summary>
        public override double StackElementScore(StackElement inItem, DataRow inRow,ref string CurrentParsedEntry)
        {
            string[] Test;
            string PostMatchTest;
            string RecordPostcode;
            string[] CurrentPostMatch;


            int AsInt = Convert.ToInt32(inRow["___LOCATOR__TYPEOFMATCH"]);
            if (AsInt != 0)
            {
                if (inRow["COMPUTED_POSTCODE"].ToString().Trim().ToUpper() == inItem.CurrentMatchString.Trim().ToUpper())
                {
                    if (inRow["COMPUTED_POSTCODE"].ToString().Trim().ToUpper().Contains("$"))
                    {
                        Test = inItem.CurrentMatchString.Split(' ');
                        string p = Test[0];
                        string p2 = Test[0];
                        p = p.Replace("$", "");
                        p2 = p2.Replace("$", "[A-Z]");
                        PostMatchTest = "^" + p + "$";
                        PostMatchTest += "|^" + p2 + "$";
                        PostMatchTest = PostMatchTest.Replace("*", "[A-Z0-9]*");
                        PostMatchTest = PostMatchTest.Replace("?", "[A-Z0-9]");

                        if (System.Text.RegularExpressions.Regex.IsMatch(inRow["POSTCODE"].ToString().Trim().ToUpper(), PostMatchTest))
                        { return 100.0; }
                        else
                        { return 0; }
                    }
                    return 100.0;
                }
                return 0.0;
            }
            else
            {
                RecordPostcode = inRow["POSTCODE"].ToString().Trim().ToUpper();
                CurrentPostMatch = inItem.CurrentMatchString.Split(' ');

                if (inItem.CurrentMatchString.IndexOfAny(new char[] { '*', '?', '$' }) >= 0)
                {
                    string p = CurrentPostMatch[0];
                    string p2 = CurrentPostMatch[0];
                    if (p.Contains("$"))
                    { p = p.Replace("$", ""); p2 = p2.Replace("$", "[A-Z]"); }
                    PostMatchTest = "^" + p + " " + CurrentPostMatch[1] + "$";
                    PostMatchTest += "|^" + p + "  " + CurrentPostMatch[1] + "$";
                    PostMatchTest += "|^" + p + CurrentPostMatch[1] + "$";
                    if (p2 != p)
                    {
                        PostMatchTest += "|^" + p2 + " " + CurrentPostMatch[1] + "$";
                        PostMatchTest += "|^" + p2 + "  " + CurrentPostMatch[1] + "$";
                        PostMatchTest += "|^" + p2 + CurrentPostMatch[1] + "$";
                    }
                    PostMatchTest = PostMatchTest.Replace("*", "[A-Z0-9]*");
                    PostMatchTest = PostMatchTest.Replace("?", "[A-Z0-9]");

                    if (System.Text.RegularExpressions.Regex.IsMatch(RecordPostcode, PostMatchTest))
                    { return 100; }
                    else
                    { return 0; }
                }
                else
                {
                    if (RecordPostcode == CurrentPostMatch[0] + " " + CurrentPostMatch[1]) { return 100.0; }
                    else if (RecordPostcode == CurrentPostMatch[0] + "  " + CurrentPostMatch[1]) { return 100.0; }
                    else if (RecordPostcode == CurrentPostMatch[0] + CurrentPostMatch[1]) { return 100.0; }
                    else { return 0; }
                }
            }
        }

    }
}
