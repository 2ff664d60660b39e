/*
 * Parses a PO box term out of an address string and resolves it against a pivot table. Parse
 * splits the input into every run of up to ten words. It keeps the runs that read "PO BOX n" or
 * "POBOX n" and pass the configured validation conditions, then pushes them and a skip element
 * onto the shared parser stack. ExpandItem later queries the pivot field for the box number,
 * constrained by the conditions of already-expanded ancestors, and pushes a scored, expanded
 * clone. ExpandItemAsResult builds the final record query from the same ancestor chain and turns
 * its rows into dictionaries through the column mappings.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using ZALLETIA.LocatorHub.Framework.Text;
using System.Data;
using ZALLETIA.LocatorHub.DataManipulation;
using ZALLETIA.LocatorHub.Framework.Connectivity;

namespace ZALLETIA.LocatorHub.Kernal.ParserMatchingMethod
{
    public class PoBoxFieldParser : Parser
    {
        /// <summary>
        /// Defaults for the row caps, the IN-clause size and the similarity threshold; the
        /// constructors reset the first three, while the result cap keeps its field initializer.
        /// </summary>
        public const int RecommendedMaxAllowedRecords = 1000;
        public const int RecommendedMaxReselectInClause = 100;
        public const int RecommendedMinSimilarityThreshold = 50;
        public const int RecommendedMaxAllowedResultSelect = 2500;

        /// <summary>
        /// Null under the short constructor. That turns off the termination handling in ExpandItem,
        /// and both the too-vague check and the extra reselect clause gathering in
        /// ExpandItemAsResult.
        /// </summary>
        private IsFullyMatchedCondition[] _CheckTerminationConditions;
        private ParseValidationCondition[] _Conditions;
        private string _ExtraSelectResultItemClause = "";
        private string _PivotTable = "";
        private string _FieldName = "";
        private int _MaxAllowedRecords = RecommendedMaxAllowedRecords;
        private int _MaxReselectInClause = RecommendedMaxReselectInClause;
        private int _MinScoreThreshold = RecommendedMinSimilarityThreshold;
        private int _MaxAllowedResultSelect = RecommendedMaxAllowedResultSelect;

        private string _PivotIDField = "";
        private string[] _MatchedRecordFields;
        /// <summary>
        /// Used unconditionally by ExpandItemAsResult and BuildMatchedRecordFromRow, so result
        /// expansion relies on the full constructor having supplied it.
        /// </summary>
        private CandidateMatchFieldMapping _BindColumnMappings = null;
        /// <summary>
        /// Optional; when it is null, or when the result table lacks its column,
        /// BuildMatchedRecordFromRow passes null decoded values to the column mappings.
        /// </summary>
        private CompressedField _CompressedField = null;

        /// <summary>
        /// Full constructor: besides the pivot table, field and conditions, it takes the compressed
        /// field, column bindings and termination conditions that result expansion uses.
        /// </summary>
        public PoBoxFieldParser(ParserDiagnosticTrace inTrace, string inIdentity, TargetLogic inTargetLogic, char inLetter, string inPivotTableName, string inFieldIdentityColumnName, ParseValidationCondition[] inConditions, double inFieldRelevance, CompressedField inCompressedFieldDefinition, CandidateMatchFieldMapping inFieldBindings, IsFullyMatchedCondition[] inCheckTerminationConditions, string inPivotIDField )
            : base(inIdentity, inTargetLogic, inLetter, inFieldRelevance, inTrace)
        {
            _PivotTable = inPivotTableName;
            _FieldName = inFieldIdentityColumnName;

            _MaxAllowedRecords = PoBoxFieldParser.RecommendedMaxAllowedRecords;
        _MaxReselectInClause = PoBoxFieldParser.RecommendedMaxReselectInClause;
          _MinScoreThreshold = PoBoxFieldParser.RecommendedMinSimilarityThreshold;
            _Conditions = inConditions;

            _CompressedField = inCompressedFieldDefinition;
            _BindColumnMappings = inFieldBindings;
            _PivotIDField = inPivotIDField;

            _CheckTerminationConditions = inCheckTerminationConditions;

        }

        /// <summary>
        /// Short constructor for a parser that only filters and expands candidates; the
        /// result-related members are left null or empty.
        /// </summary>
        public PoBoxFieldParser(ParserDiagnosticTrace inTrace, string inIdentity, TargetLogic inTargetLogic, char inLetter, string inPivotTableName, string inFieldIdentityColumnName, ParseValidationCondition[] inConditions, double inFieldRelevance)
            : base(inIdentity, inTargetLogic, inLetter, inFieldRelevance, inTrace)
        {
            _PivotTable = inPivotTableName;
            _FieldName = inFieldIdentityColumnName;

            _MaxAllowedRecords = PoBoxFieldParser.RecommendedMaxAllowedRecords;
            _MaxReselectInClause = PoBoxFieldParser.RecommendedMaxReselectInClause;
            _MinScoreThreshold = PoBoxFieldParser.RecommendedMinSimilarityThreshold;
            _Conditions = inConditions;

            _CompressedField = null;
            _BindColumnMappings = null;
            _PivotIDField = "";
            _CheckTerminationConditions = null;
        }

        #region HELPERS

        /// <summary>
        /// Extra SQL condition that is ANDed into the WHERE clause of the result query when it is
        /// not empty.
        /// </summary>
        public string ExtraSelectResultItemClause
        {
            get
            {
                return _ExtraSelectResultItemClause;
            }
            set
            {
                _ExtraSelectResultItemClause = value;
            }
        }



        /// <summary>
        /// Row cap for the expansion query; a query returning exactly this many rows produces no
        /// element.
        /// </summary>
        public int MaxAllowedRecordSelection
        {
            get
            {
                return _MaxAllowedRecords;
            }
            set
            {
                _MaxAllowedRecords = value;
            }
        }

        public int MaxItemsInInClause
        {
            get
            {
                return _MaxReselectInClause;
            }
            set
            {
                _MaxReselectInClause = value;
            }
        }

        public int MinSimilarityScore
        {
            get
            {
                return _MinScoreThreshold;
            }
            set
            {
                _MinScoreThreshold = value;
            }
        }

        /// <summary>
        /// Row cap for the result query; reaching it exactly makes ExpandItemAsResult return true
        /// without collecting records.
        /// </summary>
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

        protected ParseValidationCondition[] ParserValidationConditions
        {
            get
            {
                return _Conditions;
            }
            set
            {
                _Conditions = value;
            }
        }

        #endregion

        #region PARSER OVERRIDE METHODS



        /// <summary>
        /// Candidates are pushed first and the skip element last, so on this LIFO stack the skip
        /// alternative is popped before any PO box candidate.
        /// </summary>
        public override void Parse(string MatchString, StackElement inParentElement, Stack<StackElement> inCurrentParserStack, OperationContext inContext)
        {
            List<StackElement> StackElements = new List<StackElement>();



            // A minimum of 0 prefix words keeps every placeholder-free run; runs longer than ten
            // words are never tried.
            StackElements = ExtractAllowedStackElements(MatchString, inContext.IsFuzzyMatching, inParentElement, 0, 10);


            // The PO box pattern filter runs before the configured conditions, so the conditions
            // only see candidates already shaped like a PO box.
            StackElements = PoBoxCheck(StackElements);
            StackElements = RefineCombinations(StackElements);

            foreach (StackElement se in StackElements)
            {
                inCurrentParserStack.Push(se);

                if (this.LastTrace != null)
                {
                    this.LastTrace.StackEntryAdded(se);
                }
            }
            // add a skip element

            StackElement skipElement = new StackElement(MatchString, "", false, true, inParentElement, "", this);
            inCurrentParserStack.Push(skipElement);

            if (this.LastTrace != null)
            {
                this.LastTrace.StackEntryAdded(skipElement);
            }

        }

        protected List<StackElement> ExtractAllowedStackElements(string MatchString, bool IsFuzzy, StackElement inParentElement, int stopbeforewordCount, int maxwordcount)
        {

            // stopbeforewordCount = the number of words to reject elements from the stack 
            List<StackElement> StackElements = new List<StackElement>();
            string ScoredString = MatchString;

            
                StackElement FilterItem;


                string[] aofWords;
                string parsedWord;
                bool containsPlaceholder;
                string containedParsers;

                aofWords = ScoredString.Split(' ');

                containsPlaceholder = false;
                containedParsers = "";

                for (int wordtotake = 1; wordtotake <= maxwordcount; wordtotake++)
                {
                    // for wordcount 1 at index= words.length-1 to 1
                    for (int k = aofWords.Length - 1; k >= 0; k--)
                    {
                        // k is the index of the run's last word, so the run spans k-wordtotake+1
                        // to k and needs k+1 >= wordtotake to fit.
                        if ((k + 1 >= wordtotake))
                        {

                            containsPlaceholder = false;
                            containedParsers = "";


                            // Words are put back together in reverse order
                            for (int ptr = 0; ptr <= wordtotake - 1; ptr++)
                            {
                                // Runs that would swallow a "!" marker or another parser's
                                // placeholder are not offered.
                                if (aofWords[k - ptr] == "!" || IsElementPlaceholder(aofWords[k - ptr]))
                                {
                                    containsPlaceholder = true;
                                    break;
                                }

                                // Prepending while walking backwards restores the original order:
                                // for k=2 and three words it builds "12 ", then "BOX 12 ", then
                                // "PO BOX 12 ".
                                containedParsers = aofWords[k - ptr] + " " + containedParsers;

                            }


                            if (!containsPlaceholder)
                            {

                                parsedWord = "";



                                int realwordCount = 0;

                                // the intersection is the letter or combinations of letters thats passed to the parsers
                                for (int i = 0; i <= k - wordtotake; i++)
                                {
                                    // Prefix words are indices 0 to k-wordtotake. A "!" in the
                                    // last prefix position, right before the run, is dropped; any
                                    // other "!" is kept but not counted in realwordCount.
                                    if (!(aofWords[i] == "!" && i == k - wordtotake))
                                    {
                                        parsedWord = parsedWord + " " + aofWords[i];
                                        if (aofWords[i] != "!")
                                        {
                                            realwordCount++;
                                        }
                                    }
                                }

                                // The placeholder is "@@" plus this parser's letter, the same
                                // three-character shape IsElementPlaceholder recognises on later
                                // passes.
                                parsedWord = parsedWord + " @@" + this.ParserLetter;

                                // the rest of the string goes to the 
                                // parsers further down the stack
                                for (int i = k + 1; i <= aofWords.Length - 1; i++)
                                {
                                    parsedWord = parsedWord + " " + aofWords[i];
                                }

                                parsedWord = parsedWord.Trim();

                                // With stopbeforewordCount 0, as Parse passes, this never rejects;
                                // a higher value demands that many real words before the run.
                                if (realwordCount >= stopbeforewordCount)
                                {
                                    // we dont allow some meaning to words that contain places holders... 
                                    FilterItem = new StackElement(parsedWord, containedParsers.Trim(), false, false, inParentElement, "", this);
                                    StackElements.Add(FilterItem);
                                }

                            }
                        }
                    }
                }

                return StackElements;
        }

        private bool IsElementPlaceholder(string inText)
        {
            if (inText.Length != 3)
            {
                return false;
            }

            return inText.StartsWith("@@") && Char.IsLetter(inText[2]);
        }

        /// <summary>
        /// Keeps only candidates whose match text is exactly "PO BOX " or "POBOX " followed by
        /// digits. Matching is case-sensitive, so "PO BOX 12" stays while "po box 12", "PO BOX" and
        /// "PO BOX 12A" are removed. Walking backwards lets RemoveAt run without skipping entries.
        /// </summary>
        protected List<StackElement> PoBoxCheck(List<StackElement> inElements)
        {
            for (int i = inElements.Count - 1; i >= 0; i--)
            {
                // for each element 
                StackElement se = inElements[i];

               if (!Regex.IsMatch(se.CurrentMatchString, @"^PO BOX [0-9]*$|^POBOX [0-9]*$"))
               {
                         inElements.RemoveAt(i);
               }
            }

            return inElements;
        }

        /// <summary>
        /// Removes a candidate as soon as any condition rejects it, and the break stops a second
        /// RemoveAt on the same index. A null condition list keeps every candidate.
        /// </summary>
        protected List<StackElement> RefineCombinations(List<StackElement> inElements)
        {
            if (_Conditions != null)
            {
                for (int i = inElements.Count - 1; i >= 0; i--)
                {
                    // for each element 
                    StackElement se = inElements[i];

                    foreach (ParseValidationCondition vc in _Conditions)
                    {
                        if (!vc.IsValidEntry(se))
                        {
                            inElements.RemoveAt(i);
                            break;
                        }
                    }
                }
            }
            return inElements;
        }

        /// <summary>
        /// Resolves a PO box candidate against the pivot table. Each expanded ancestor with a match
        /// adds a condition, taken from its SelectCondition or, for parsers that need clause
        /// building, from BuildReselectClause. Each condition gets a distinct alias prefix (CC,
        /// CCC, ...) so its {P} and {L} tokens do not collide, while {NEWPIVOT} is mapped to this
        /// query's pivot.
        /// </summary>
        public override void ExpandItem(StackElement inItem, OperationContext inContext, Stack<StackElement> inCurrentParserStack)
        {
            // A branch recorded as a dead end earlier is dropped without querying the database.
            if (inContext.DeadEndQueryManager.IsDeadEndBranch(inItem))
            {
                if (this.LastTrace != null)
                {
                    this.LastTrace.StackEntryRemoved(inItem, "DEADEND (NO QUERY NEEDED)");
                }

                return;
            }




            string sql;
            sql =
                    "SELECT DISTINCT " + Connection.MaxRecordClause(_MaxAllowedRecords, MaxRecordClausePosition.FollowingSelectStatement, false) + " {P}." + _FieldName + " FROM " + Connection.TableShortCut(_PivotTable, "{P}") + " ";
            string strWhere;
            string strWherep, rs, strWhereoverall;

            strWhere = "";

            // ExtractPoBoxNumber turns "PO BOX 12" into "12", which is compared with the pivot
            // field as a SQL string literal.
            strWhere = "WHERE {P}." + _FieldName + "=" + Connection.SqlStringExpression(ExtractPoBoxNumber(inItem.CurrentMatchString)) + " ";

            StackElement ParentActionPointer;
            strWhereoverall = "";

            // Starts at the parent, unlike ExpandItemAsResult, because this item's own
            // SelectCondition is only set after the query below has run.
            ParentActionPointer = inItem.Parent;

            strWherep = "C";


            while (ParentActionPointer != null)
            {
                if (ParentActionPointer.HasBeenExpanded)
                {


                    if (!string.IsNullOrEmpty(ParentActionPointer.CurrentMatchString))
                    {
                        if (!ParentActionPointer.OwnerParser.RequiresClauseBuilding)
                        {
                            strWherep = strWherep + "C";
                            if (!string.IsNullOrEmpty(strWhereoverall))
                            {
                                strWhereoverall += " AND ";
                            }

                            // Example: an ancestor condition "{NEWPIVOT}.X IN ('A')" becomes
                            // "{P}.X IN ('A')" and finally "P.X IN ('A')". In the same condition,
                            // "{P}.Y" becomes "CCP.Y" for the first contributing ancestor.
                            strWhereoverall += ParentActionPointer.SelectCondition.Replace("{L}", strWherep + "L").Replace("{P}", strWherep + "P").Replace("{NEWPIVOT}", "{P}");
                        }
                        else
                        {
                            rs = ParentActionPointer.OwnerParser.BuildReselectClause(inItem, ParentActionPointer, TypeOfReselectClause.ClauseUsedWhilstParsing);
                            if (!string.IsNullOrEmpty(rs))
                            {
                                strWherep = strWherep + "C";
                                if (!string.IsNullOrEmpty(strWhereoverall))
                                {
                                    strWhereoverall += " AND ";
                                }

                                strWhereoverall += rs.Replace("{L}", strWherep + "L").Replace("{P}", strWherep + "P").Replace("{NEWPIVOT}", "{P}");
                            }
                        }
                    }
                }

                ParentActionPointer = ParentActionPointer.Parent;

            }


            // Ancestor conditions are ANDed after the PO box equality, followed by the row cap in
            // whatever WHERE-clause form the connection supplies.
            strWhere = strWhere + (string.IsNullOrEmpty(strWhereoverall) ? "" : " AND " + strWhereoverall) + " " + Connection.MaxRecordClause(_MaxAllowedRecords, MaxRecordClausePosition.WhereClause, true);
            sql = sql + strWhere;

            sql = sql.Replace("{P}", "P").Replace("{L}", "L").Replace("{NEWPIVOT}", "P");

       
            DataTable ret2;

            ret2 = Target.CachingConnection.ExecuteDataTable(sql);

            StackElement newActionElement;

            // No rows: the branch is recorded as a dead end, so IsDeadEndBranch stops later calls
            // before they query.
            if (ret2.Rows.Count == 0)
            {
                if (this.LastTrace != null)
                {
                    this.LastTrace.StackEntryRemoved(inItem, "DEADEND");
                }

                inContext.DeadEndQueryManager.AddDeadEndBranch(inItem);
                return;
            }

            // When exactly _MaxAllowedRecords rows come back, nothing is pushed and the branch is
            // not recorded as a dead end.
            if (ret2.Rows.Count != _MaxAllowedRecords)
            {
                newActionElement = inItem.Clone();
                newActionElement.HasBeenExpanded = true;
                List<string> matchedf = new List<string>();



                foreach (DataRow r in ret2.Rows)
                {
                    // Every row is an exact match on the box number, so each value gets the full
                    // score of 100.
                    double iScore = 100;
                    matchedf.Add(r[0].ToString());
                    newActionElement.AddOptionScore(r[0].ToString(), iScore);

                }

                if (matchedf.Count == 0)
                {
                    inContext.DeadEndQueryManager.AddDeadEndBranch(inItem);

                    if (this.LastTrace != null)
                    {
                        this.LastTrace.StackEntryRemoved(inItem, "DEADEND");
                    }

                    return;
                }


                string clauseForReselecting = "";

                // Stored as the clone's SelectCondition so that descendants can constrain their
                // own queries to these values through the {NEWPIVOT} token.
                clauseForReselecting = "{NEWPIVOT}." + _FieldName + " IN (" + TextAlgorithm.CommaAppend(matchedf.ToArray(), '\'', "") + ")";



                newActionElement.SelectCondition = clauseForReselecting;

                if (_CheckTerminationConditions != null)
                {
                    bool carryon = false;


                    // Only the first condition that reports too vague or fully matched decides. If
                    // it allows continued parsing, the unfinished element is pushed and then a
                    // fully matched clone, so the clone is popped first; otherwise only the fully
                    // matched element is pushed.
                    foreach (IsFullyMatchedCondition caux in _CheckTerminationConditions)
                    {
                        if (caux.EvaluateAsTooVague || caux.IsFullyMatched(newActionElement))
                        {
                            if (caux.ContinueParsingEntry(newActionElement))
                            {
                                inCurrentParserStack.Push(newActionElement);
                                newActionElement = newActionElement.Clone();
                                newActionElement.IsFullyMatched = true;
                                inCurrentParserStack.Push(newActionElement);


                            }
                            else
                            {
                                newActionElement.IsFullyMatched = true;
                                inCurrentParserStack.Push(newActionElement);
                            }

                            carryon = true;
                            break;
                        }
                    }


                    // No condition applied, so the expanded element goes back on the stack
                    // unchanged for further parsing.
                    if (!carryon)
                    {
                        inCurrentParserStack.Push(newActionElement);
                    }
                }
                else
                {
                    inCurrentParserStack.Push(newActionElement);
                }



            }
        }

        /// <summary>
        /// Removes spaces first, then every "PO" and "BOX": "PO BOX 12" becomes "POBOX12", then
        /// "BOX12", then "12".
        /// </summary>
        private string ExtractPoBoxNumber(string inClause)
        {
            return inClause.Replace(" ", "").Replace("PO", "").Replace("BOX", "");
        }


        /// <summary>
        /// Builds and runs the record query for a chosen item and appends its rows to FoundRecords.
        /// Returns true when a too-vague termination condition is not fully matched, or when the
        /// row count reaches _MaxAllowedResultSelect exactly. Returns false when no rows came back
        /// or when records were added.
        /// </summary>
        public override bool ExpandItemAsResult(StackElement inItem, OperationContext inContext, List<Dictionary<string, object>> FoundRecords, DataColumnCollection inRequiredColumns)
        {

            if (_CheckTerminationConditions != null)
            {
                foreach (IsFullyMatchedCondition caux in _CheckTerminationConditions)
                {
                    // The too-vague check runs before any SQL, so an item that is not fully
                    // matched never reaches the database here.
                    if (caux.EvaluateAsTooVague)
                    {
                        if (!caux.IsFullyMatched(inItem))
                        {

                            return true;
                        }
                    }
                }
            }

            string sql;

            sql =
                    "SELECT "+ this.Connection.MaxRecordClause(_MaxAllowedResultSelect,MaxRecordClausePosition.FollowingSelectStatement,false) + " " + _BindColumnMappings.FieldSelectionList("{P}") + "  FROM " + Connection.TableShortCut(_PivotTable, "{P}") + " " + _BindColumnMappings.ConstructInnerJoins("{P}", Connection) + " ";



            string strWhere;
            string strWherep, strWhereoverall;




            strWhere = "";

            strWhereoverall = "";


            StackElement ParentActionXPointer;

            strWherep = "C";

            Dictionary<string, string> lineageConditions = new Dictionary<string, string>();

            string sExtraSelectReselect = "";

            // Starts at the item itself so that its own SelectCondition is part of the filter.
            ParentActionXPointer = inItem;
            while (ParentActionXPointer != null)
            {
                if (ParentActionXPointer.HasBeenExpanded)
                {
                    if (!string.IsNullOrEmpty(ParentActionXPointer.CurrentMatchString))
                    {
                        // Low-content ancestors add no condition; the item itself is never skipped
                        // for that reason and never routed to BuildReselectClause.
                        if (!ParentActionXPointer.IsLowContentElement || ParentActionXPointer == inItem)
                        {

                            if (!ParentActionXPointer.OwnerParser.RequiresClauseBuilding || ParentActionXPointer == inItem)
                            {
                                strWherep = strWherep + "C";
                                if (!string.IsNullOrEmpty(strWhereoverall))
                                {
                                    strWhereoverall += " AND ";
                                }

                                strWhereoverall += ParentActionXPointer.SelectCondition.Replace("{L}", strWherep + "L").Replace("{P}", strWherep + "P").Replace("{NEWPIVOT}", "{P}");
                            }
                            else
                            {
                                string otherclaus;

                                // Clause-building ancestors supply a result-time clause here. With
                                // termination conditions configured, they also supply a
                                // picked-item clause that is collected separately in
                                // sExtraSelectReselect.
                                otherclaus = ParentActionXPointer.OwnerParser.BuildReselectClause(inItem, ParentActionXPointer, TypeOfReselectClause.ClauseUsedWhilstSelectingResult);

                                if (!string.IsNullOrEmpty(otherclaus))
                                {
                                    strWherep = strWherep + "C";
                                    if (!string.IsNullOrEmpty(strWhereoverall))
                                    {
                                        strWhereoverall += " AND ";
                                    }

                                    strWhereoverall += otherclaus.Replace("{L}", strWherep + "L").Replace("{P}", strWherep + "P").Replace("{NEWPIVOT}", "{P}");
                                }

                                if (_CheckTerminationConditions != null)
                                {
                                    // some additional terms should be added to the Sql Clause. 


                                    otherclaus = ParentActionXPointer.OwnerParser.BuildReselectClause(inItem, ParentActionXPointer, TypeOfReselectClause.ClauseUsedWhilstExpandingPickedItem);


                                    // The AND separator is only inserted when both sides are
                                    // non-empty, so empty clauses leave no dangling AND.
                                    if (!string.IsNullOrEmpty(sExtraSelectReselect) && !string.IsNullOrEmpty(otherclaus))
                                    {
                                        sExtraSelectReselect += " AND ";
                                    }
                                    sExtraSelectReselect += otherclaus;
                                }

                            }
                        }


                    }

                }

                // Every element in the chain, expanded or not, is recorded under its "@@"
                // placeholder key; Dictionary.Add throws ArgumentException if two elements share a
                // parser letter.
                lineageConditions.Add("@@" + ParentActionXPointer.OwnerParser.ParserLetter, ParentActionXPointer.CurrentMatchString);
                ParentActionXPointer = ParentActionXPointer.Parent;
            }

            // The combined conditions are parenthesised before the optional extra clause and the
            // row cap are appended.
            strWhere = strWhere + "WHERE (" + strWhereoverall + ") " + (string.IsNullOrEmpty(_ExtraSelectResultItemClause) ? "" : " AND " + _ExtraSelectResultItemClause + " ") + Connection.MaxRecordClause(_MaxAllowedResultSelect, MaxRecordClausePosition.WhereClause, true);
            sql = sql + strWhere;



            sql = sql.Replace("{P}", "P").Replace("{L}", "L").Replace("{NEWPIVOT}", "P");


            DataTable ret2;


            ret2 = Target.CachingConnection.ExecuteDataTable(sql);



            if (ret2.Rows.Count == 0)
            {


                return false;
            }

            // Below the cap each row becomes a record; BuildMatchedRecordFromRow may return null,
            // and such rows are skipped.
            if (ret2.Rows.Count != _MaxAllowedResultSelect)
            {
                foreach (DataRow rr in ret2.Rows)
                {
                    Dictionary<string, object> additionData = BuildMatchedRecordFromRow(rr, inRequiredColumns, lineageConditions, sExtraSelectReselect);

                    if (additionData != null)
                    {
                        FoundRecords.Add(additionData);
                    }
                }

                return false;
            }

            return true;

        }


        /// <summary>
        /// Builds one record keyed by the requested column names. Each value comes from the column
        /// mappings, using the row, the decoded compressed values and the placeholder-to-match map.
        /// </summary>
        protected virtual Dictionary<string, object> BuildMatchedRecordFromRow(DataRow inRow, DataColumnCollection inBindColumns, Dictionary<string, string> inParserMatches, string sExtraReselect)
        {
            Dictionary<string, object> ret;


            ret = new Dictionary<string, object>();

            Dictionary<string, object> vals = null;

            if (_CompressedField != null)
            {

                // this is required to co-existing with un compiled databases... 
                if (inRow.Table.Columns[_CompressedField.CompressedFieldName] == null)
                {
                    vals = null;
                }
                else
                {
                    vals = _CompressedField.ExtractFieldValues(inRow[_CompressedField.CompressedFieldName].ToString());
                }
            }

            foreach (DataColumn dc in inBindColumns)
            {
                ret.Add(dc.ColumnName, _BindColumnMappings.GetColumnValue(dc.ColumnName, this._CompressedField, inRow, vals, inParserMatches));
            }


            // Carries the picked-item reselect clause with the record; assigning by indexer
            // overwrites a bound column of the same name rather than throwing.
            ret["____LOCATOR___RESELECTDATA"] = sExtraReselect;
          
            return ret;
        }

        
        /// <summary>
        /// A non-negative OverrideScore wins. Otherwise the item is scored against this parser's
        /// field value, which must be present in vals or a KeyNotFoundException is thrown.
        /// </summary>
        public override double StackElementScore(StackElement inItem, Dictionary<string, object> vals, ref string CurrentParsedEntry)
        {
            if (inItem.OverrideScore >= 0)
            {
                return inItem.OverrideScore;
            }

            return inItem.Score(vals[_FieldName].ToString());
        }

        /// <summary>
        /// Same rule as the dictionary overload, reading the field from the DataRow.
        /// </summary>
        public override double StackElementScore(StackElement inItem, DataRow inRow, ref string CurrentParsedEntry)
        {
            if (inItem.OverrideScore >= 0)
            {
                return inItem.OverrideScore;
            }

            return inItem.Score(inRow[_FieldName].ToString());
            
        }




        #endregion




    }
}
