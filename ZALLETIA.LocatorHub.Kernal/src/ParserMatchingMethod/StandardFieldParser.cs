/*
 * Matches one field of an input string against a lookup table of cleaned text and a pivot table of
 * records, as one parser in a stack-driven search. Parse breaks the input into every run of up to
 * ten consecutive words, swaps each run for an @@-letter placeholder, adds abbreviation and AND
 * variants, filters them by validation conditions and pushes them on the shared parser stack.
 * ExpandItem later takes such an element, queries the lookup table by exact, wildcard or fuzzy
 * text, narrowed by the SQL conditions of already expanded ancestors, and pushes an expanded clone
 * carrying a SelectCondition for its matching IDs. ExpandItemAsResult joins the SelectConditions
 * of the whole chain into one pivot query and turns each returned row into a record dictionary.
 * Both expansion steps share the operation context's dead-end and similar-query managers, so known
 * empty branches are skipped and earlier result tables can be filtered instead of queried again.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Text.RegularExpressions;

using ZALLETIA.LocatorHub.DataManipulation;
using ZALLETIA.LocatorHub.Framework.Connectivity;
using ZALLETIA.LocatorHub.Framework.Text;


namespace ZALLETIA.LocatorHub.Kernal.ParserMatchingMethod
{
	/// <summary>
	/// Generated SQL uses {L} for the lookup alias, {P} for the pivot alias and {NEWPIVOT} for the
	/// pivot row of the enclosing query; each consumer renames them per nesting level before a
	/// query is run.
	/// </summary>
	public class StandardFieldParser : Parser
	{
		/// <summary>
		/// Full constructor for parsers that also build result records: it stores the compressed
		/// field, column bindings and termination conditions, and resets the static _Counter,
		/// shared by every instance, to zero.
		/// </summary>
		public StandardFieldParser(ParserDiagnosticTrace inTrace, string inIdentity, TargetLogic inTargetLogic, char inLetter,
			string inPivotTableName, string inLookupTableName, string inFieldIdentityColumnName, int inLogicalBinaryType,
			ParseValidationCondition[] inConditions, double inFieldRelevance, CompressedField inCompressedFieldDefinition,
			CandidateMatchFieldMapping inFieldBindings, IsFullyMatchedCondition[] inCheckTerminationConditions, string inPivotIDField)
			: base(inIdentity, inTargetLogic, inLetter, inFieldRelevance, inTrace)
		{
			_Abbreviations = inTargetLogic.LoadedAbbreviations();
			_MaxAllowedResultSelect = StandardFieldParser.RecommendedMaxAllowedResultSelect;
			_LookupTable = inLookupTableName;
			_PivotTable = inPivotTableName;
			_FieldName = inFieldIdentityColumnName;
			_MaxAllowedRecords = StandardFieldParser.RecommendedMaxAllowedRecords;
			_MaxReselectInClause = StandardFieldParser.RecommendedMaxReselectInClause;
			// Both constructors replace the field's initial 80 with 74, and ExpandItem accepts
			// only scores strictly above it.
			_MinScoreThreshold = RecommendedMinSimilarityThreshold;
			_LogicalBinaryType = inLogicalBinaryType;
			_Conditions = inConditions;
			_CompressedField = inCompressedFieldDefinition;
			_BindColumnMappings = inFieldBindings;
			_PivotIDField = inPivotIDField;
			_CheckTerminationConditions = inCheckTerminationConditions;
			_Counter = 0;
		}

		/// <summary>
		/// Lighter constructor: it leaves the compressed field, column bindings and termination
		/// conditions null and the pivot ID field empty, and does not touch _Counter.
		/// </summary>
		public StandardFieldParser(ParserDiagnosticTrace inTrace, string inIdentity, TargetLogic inTargetLogic, char inLetter,
			string inPivotTableName, string inLookupTableName, string inFieldIdentityColumnName, int inLogicalBinaryType,
			ParseValidationCondition[] inConditions, double inFieldRelevance)
			: base(inIdentity, inTargetLogic, inLetter, inFieldRelevance, inTrace)
		{
			_Abbreviations = inTargetLogic.LoadedAbbreviations();
			_MaxAllowedResultSelect = StandardFieldParser.RecommendedMaxAllowedResultSelect;

			_LookupTable = inLookupTableName;
			_PivotTable = inPivotTableName;
			_FieldName = inFieldIdentityColumnName;
			_MaxAllowedRecords = StandardFieldParser.RecommendedMaxAllowedRecords;
			_MaxReselectInClause = StandardFieldParser.RecommendedMaxReselectInClause;
			_MinScoreThreshold = RecommendedMinSimilarityThreshold;
			_LogicalBinaryType = inLogicalBinaryType;
			_Conditions = inConditions;
			_CompressedField = null;
			_BindColumnMappings = null;
			_PivotIDField = "";
			_CheckTerminationConditions = null;
		}


		

		#region Statics

		/// <summary>
		/// Shared by all instances; counts how often ExpandItem builds its lookup result from
		/// reused tables instead of running the query.
		/// </summary>
		static int _Counter = 0;


		#endregion

		#region Query buildingVariables

		/// <summary>
		/// Either character in a phrase marks it wildcarded; ExpandItem turns them into SQL '%' and
		/// '_', IsLowContentCondition into regex classes.
		/// </summary>
		protected static readonly char[] WildcardCharacters = { '*', '?' };

		/// <summary>
		/// When set, the first condition that is too vague or finds an element fully matched
		/// decides whether that element is also pushed as fully matched.
		/// </summary>
		private IsFullyMatchedCondition[] _CheckTerminationConditions = null;


		private ParseValidationCondition[] _Conditions = null;

		/// <summary>
		/// Replacing these changes which candidates RefineCombinations keeps.
		/// </summary>
		protected ParseValidationCondition[] ParserValidationConditions
		{
			get { return _Conditions; }
			set { _Conditions = value; }
		}

		/// <summary>
		/// Loaded from the target logic at construction; supplies the variations used by
		/// ExpandAbbreviations.
		/// </summary>
		private Abbreviations _Abbreviations = null;

		protected Abbreviations AbbreviationSubstitutions
		{
			get { return _Abbreviations; }
		}

		/// <summary>
		/// ANDed after the combined chain conditions in ExpandItemAsResult's WHERE clause; an empty
		/// value adds nothing.
		/// </summary>
		private string _ExtraSelectResultItemClause = "";

		public string ExtraSelectResultItemClause
		{
			get { return _ExtraSelectResultItemClause; }
			set { _ExtraSelectResultItemClause = value; }
		}

		private string _LookupTable = "";
		private string _PivotTable = "";
		private string _FieldName = "";
		/// <summary>
		/// Row limit for lookup queries in ExpandItem; a result with exactly this many rows is
		/// treated as possibly truncated, so no ID list is built from it.
		/// </summary>
		private int _MaxAllowedRecords = RecommendedMaxAllowedRecords;

		public int MaxAllowedRecordSelection
		{
			get { return _MaxAllowedRecords; }
			set { _MaxAllowedRecords = value; }
		}
		/// <summary>
		/// Below this many accepted IDs the select condition lists them literally; at or above it,
		/// the lookup WHERE clause is embedded as a subquery.
		/// </summary>
		private int _MaxReselectInClause = RecommendedMaxReselectInClause;

		public int MaxItemsInInClause
		{
			get { return _MaxReselectInClause; }
			set { _MaxReselectInClause = value; }
		}

		private int _MinScoreThreshold = 80;

		public int MinSimilarityScore
		{
			get { return _MinScoreThreshold; }
			set { _MinScoreThreshold = value; }
		}

		public const int RecommendedMaxAllowedRecords = 1000;
		public const int RecommendedMaxReselectInClause = 100;
		public const int RecommendedMinSimilarityThreshold = 74;
		public const int RecommendedMaxAllowedResultSelect = 2500;

		/// <summary>
		/// Row limit for ExpandItemAsResult; a count equal to it makes that method return true
		/// without adding records.
		/// </summary>
		private int _MaxAllowedResultSelect = RecommendedMaxAllowedResultSelect;

		public int MaxResultSelection
		{
			get { return _MaxAllowedResultSelect; }
			set { _MaxAllowedResultSelect = value; }
		}

		private int _LogicalBinaryType = 0;
		private string _PivotIDField = "";
        private string[] _MatchedRecordFields = null;
		/// <summary>
		/// Only consulted for truncated exact or wildcard lookups: when false those are pushed
		/// without checking termination conditions.
		/// </summary>
		private bool _CheckVagueWildcardClausesForFullyMatched = false;

		public bool CheckVagueWildcardClausesForFullyMatched
		{
			get { return _CheckVagueWildcardClausesForFullyMatched; }
			set { _CheckVagueWildcardClausesForFullyMatched = value; }
		}

		/// <summary>
		/// Maps a parser letter to marker text; ExpandItemAsResult replaces the marker in its WHERE
		/// clause with that parser's own condition, or removes it.
		/// </summary>
		private Dictionary<string, string> _InLineReplacementClauses = new Dictionary<string, string>();
		private CandidateMatchFieldMapping _BindColumnMappings = null;
		private CompressedField _CompressedField = null;
		private string[] _LowContentTerms = null;

		#region " NEW - Merged Parser Functions"

		/// <summary>
		/// Pushes the filtered candidates and then a marker element built from the whole
		/// MatchString; pushed last, the marker sits on top of the stack and is popped before any
		/// candidate.
		/// </summary>
		public override void Parse(string MatchString, StackElement inParentElement, Stack<StackElement> inCurrentParserStack, OperationContext inContext)
		{
			List<StackElement> lst = new List<StackElement>();

			// stopbeforewordCount 0 keeps every candidate; maxwordcount 10 limits phrases to ten
			// words.
			lst = ExtractAllowedStackElements(MatchString, inContext.IsFuzzyMatching, inParentElement, 0, 10);
			// Abbreviations are expanded before AND variants, so abbreviated forms get AND
			// variants too, and validation runs last so every variant is checked.
			lst = ExpandAbbreviations(lst);
			lst = ExpandAndAndAmphersand(lst);
			lst = RefineCombinations(lst);
			foreach (StackElement se in lst)
			{
				inCurrentParserStack.Push(se);
				if (LastTrace != null) { LastTrace.StackEntryAdded(se); }
			}

			//This has to be done
			StackElement deadHeadMmarker = new StackElement(MatchString, "", false, true, inParentElement, "", this);
			inCurrentParserStack.Push(deadHeadMmarker);
			if (LastTrace != null) { LastTrace.StackEntryAdded(deadHeadMmarker); }
		}

        protected List<StackElement> ExtractAllowedStackElements(string MatchString, bool IsFuzzy, StackElement inParentElement, int stopbeforewordCount, int maxwordcount)
        {
            List<StackElement> newElements = new List<StackElement>();
            string orginalString = MatchString;

            //Extract "acceptable" words from the string to search for i.e If 5 is kept as a value
            //reduce the words into small chunks that will be more accurate and quicker, rather than searching for the full string           
            StackElement newElement;
            string[] wordBits;
            bool skip = false;

            string text;
            int x, y, wordCount;
            string newWord;
            int z;


            wordBits = orginalString.Split(' ');
            skip = false;
            text = "";

            for (x = 1; x <= maxwordcount; x++)
            {
                for (y = wordBits.Length - 1; y >= 0; y--)
                {
                    // A run of x words ending at index y needs y+1 >= x, so runs longer than the
                    // input produce nothing.
                    if ((y + 1) >= x)
                    {
                        skip = false;
                        text = "";
                        // Walks back from the run's end and prepends, keeping the original word
                        // order; a '!' or an existing placeholder anywhere in the run discards it.
                        for (z = 0; z <= x - 1; z++)
                        {
                            if (((wordBits[y - z] == "!")) || (IsElementPlaceholder(wordBits[y - z])))
                            {
                                //Cannot process something with a placeholde and ! in it
                                skip = true;
                                break;
                            }
                            text = wordBits[y - z] + " " + text;
                        }
                        if (skip == false)
                        {
                            newWord = "";
                            wordCount = 0;
                            // Copies the words before the run; a '!' directly before the run is
                            // dropped, and wordCount counts the kept words other than '!' for
                            // comparison with stopbeforewordCount.
                            for (z = 0; z <= y - x; z++)
                            {
                                if ((wordBits[z] == "!") && (z == (y - x)))
                                {
                                }
                                else
                                {
                                    newWord = newWord + " " + wordBits[z];
                                    if (wordBits[z] != "!")
                                    {
                                        wordCount += 1;
                                    }
                                }
                            }

                            // The placeholder goes where the run was, followed by all words after
                            // it.
                            newWord = string.Concat(newWord, " @@", ParserLetter);
                            for (z = (y + 1); z <= (wordBits.Length - 1); z++)
                            {
                                newWord = newWord + " " + wordBits[z];
                            }
                            newWord = newWord.Trim();
                            if (skip == false)
                            {
                                if (wordCount >= stopbeforewordCount)
                                {
                                    newElement = new StackElement(newWord, text.Trim(), false, false, inParentElement, "", this);
                                    newElements.Add(newElement);
                                }
                            }
                        }

                    }
                }
            }
            return newElements;
        }

		private bool IsElementPlaceholder(string inText)
		{
			if (inText.Length != 3) { return false; }
			if (inText.StartsWith("@@") == false) { return false; }
			return char.IsLetter(inText[2]);
		}

		/// <summary>
		/// Removes, in place, each element that any validation condition rejects and returns the
		/// same list; with no conditions the list comes back unchanged. Walking from the end keeps
		/// RemoveAt from shifting elements not yet visited.
		/// </summary>
		protected List<StackElement> RefineCombinations(List<StackElement> inElements)
		{
			//Remove all stack entries with eoes in that are too small.
			//This is a simplified fudge and if several eoes are combined together a few more rules will need to be added
			if (_Conditions != null)
			{
				for (int x = inElements.Count - 1; x >= 0; x--)
				{
					StackElement se = inElements[x];
					foreach (ParseValidationCondition c in _Conditions)
					{
                        if (c.IsValidEntry(se) == false)
                        {
							inElements.RemoveAt(x);
							break;
						}
					}
				}
			}
			return inElements;
		}


        /// <summary>
        /// Keeps the first element for each match-string and parse-string pair and follows it with
        /// a clone for each abbreviation variation not already seen. Clones are not expanded again,
        /// and a later element whose pair equals an earlier variation is dropped.
        /// </summary>
        protected List<StackElement> ExpandAbbreviations(List<StackElement> inElements)
        {
            List<string> done = new List<string>();
            List<StackElement> newElements = new List<StackElement>();
            List<string> variations;
            foreach (StackElement se in inElements)
            {
                if (done.Contains(se.CurrentMatchString + ":" + se.NextParseString) == false)
                {
                    newElements.Add(se);
                    done.Add(se.CurrentMatchString + ":" + se.NextParseString);
                    variations = _Abbreviations.GenerateSubstitutedVariations(se.CurrentMatchString);
                    foreach (string variation in variations)
                    {
                        if (done.Contains(variation + ":" + se.NextParseString) == false)
                        {
                            StackElement elment = se.Clone();
                            elment.CurrentMatchString = variation;
                            done.Add(elment.CurrentMatchString + ":" + elment.NextParseString);
                            newElements.Add(elment);
                        }
                    }
                }
            }
            return newElements;
        }

		/// <summary>
		/// Same de-duplication as ExpandAbbreviations; a phrase containing " AND " (uppercase,
		/// spaced) also gets a clone with every such word removed, e.g. "BLACK AND WHITE" yields
		/// "BLACK WHITE".
		/// </summary>
		protected virtual List<StackElement> ExpandAndAndAmphersand(List<StackElement> inElements)
		{
			List<string> done = new List<string>();
			List<StackElement> newElements = new List<StackElement>();
			foreach (StackElement se in inElements)
			{
				if (done.Contains(se.CurrentMatchString + ":" + se.NextParseString) == false)
				{
					newElements.Add(se);
					done.Add(se.CurrentMatchString + ":" + se.NextParseString);
					if (se.CurrentMatchString.Contains(" AND "))
					{
                        string amp = se.CurrentMatchString.Replace(" AND ", " ");
						if (done.Contains(amp + ":" + se.NextParseString) == false)
						{
							StackElement elment = se.Clone();
							elment.CurrentMatchString = amp;
							done.Add(elment.CurrentMatchString + ":" + elment.NextParseString);
							newElements.Add(elment);
						}
					}
				}
			}
			return newElements;
		}

		#endregion

		/// <summary>
		/// Resolves one candidate phrase against the lookup table and pushes an expanded clone
		/// whose SelectCondition restricts pivot rows to the matched IDs; empty or rejected results
		/// record the item as a dead end so later identical branches skip the query.
		/// </summary>
		public override void ExpandItem(StackElement inItem, OperationContext inContext, Stack<StackElement> inCurrentParserStack)
		{

			if (inContext.DeadEndQueryManager.IsDeadEndBranch(inItem) == true)
			{
                if (LastTrace != null)
                {
                    LastTrace.StackEntryRemoved(inItem, "DEADEND (NO QUERY NEEDED)");
                }
                return;
			}

			bool wildcarded = (inItem.CurrentMatchString.IndexOfAny(StandardFieldParser.WildcardCharacters) >= 0);
            string q = string.Concat(
                "SELECT DISTINCT ",
                Connection.MaxRecordClause(this._MaxAllowedRecords, MaxRecordClausePosition.FollowingSelectStatement, false), 
                " {L}.CLEAN_TEXT, {L}.ID, {L}.BINTYPE FROM ", 
                Connection.TableShortCut(this._LookupTable, "{L}"), 
                " ");
			string s = "";
			List<object> CleaningParameters = new List<object>();
			// Wildcard and exact searches only consider rows with RID above zero; the fuzzy search
			// compares MDX_TEXT with every fuzzy variation of the phrase instead.
			if (wildcarded == true)
			{
                s = "WHERE " + Connection.LikeCondition("{L}.CLEAN_TEXT", Connection.SqlStringExpression(inItem.CurrentMatchString.Replace('*', '%').Replace('?', '_'))) + " AND {L}.RID>0";
			}
			else if (inContext.IsFuzzyMatching == true)
			{
				string variations = FuzzyVariationForms(inItem.CurrentMatchString);
				// Without fuzzy variations no IN list can be built, so the branch is closed
				// without querying.
				if (string.IsNullOrEmpty(variations)) {
					inContext.DeadEndQueryManager.AddDeadEndBranch(inItem);
					return;
				}
				s = "WHERE {L}.MDX_TEXT IN (" + variations + ")";
			}
			else
			{
				s = "WHERE {L}.CLEAN_TEXT=" + Connection.SqlStringExpression(inItem.CurrentMatchString) + " AND {L}.RID>0";
			}

			string pivotSQL = "";
            bool isPivotClauseUsed = false;
            StackElement ste = inItem.Parent;
            pivotSQL = "";
            bool CheckParentSelect = true;
            string newShortCut = "C";

            // Stored on the item so ExpandItemAsResult can skip its SQL as well; low-content and
            // wildcarded phrases are looked up without ancestor constraints.
            inItem.IsLowContentElement = IsLowContentCondition(inItem, inContext);

            if (inItem.IsLowContentElement == false && wildcarded == false)
            {
                // Collects the conditions of expanded ancestors, skipping empty ones and
                // wildcarded phrases of this parser type. Each condition gets an alias prefix one
                // C longer than the last: the first becomes CCL/CCP, the next CCCL/CCCP, so nested
                // subqueries don't collide, while {NEWPIVOT} becomes {P} and ties the condition to
                // the EXISTS pivot row.
                while (ste != null)
                {
                    if (ste.HasBeenExpanded == true && string.IsNullOrEmpty(ste.CurrentMatchString) == false)
                    {
                        if (!(ste.OwnerParser is StandardFieldParser && ste.CurrentMatchString.IndexOfAny(StandardFieldParser.WildcardCharacters) >= 0))
                        {
                            // An ancestor carrying an override score disables the reuse of earlier
                            // EXPANDREUSE tables below.
                            if (ste.OverrideScore != -1) { CheckParentSelect = false; }
                            if (ste.OwnerParser.RequiresClauseBuilding == false)
                            {
                                newShortCut = string.Concat(newShortCut, "C");
                                isPivotClauseUsed = true;
                                if (string.IsNullOrEmpty(pivotSQL) == false) {
                                    pivotSQL += " AND ";
                                }
                                pivotSQL += ste.SelectCondition.Replace("{L}", newShortCut + "L").Replace("{P}", newShortCut + "P").Replace("{NEWPIVOT}", "{P}");
                            }
                            else
                            {
                                //CELL SELECTION
                                //selecting logical qualifiers, have to query again
                                string DifferentiatorCell = ste.OwnerParser.BuildReselectClause(inItem, ste, TypeOfReselectClause.ClauseUsedWhilstParsing);
                                // An empty reselect clause adds no constraint and takes no alias.
                                if (string.IsNullOrEmpty(DifferentiatorCell) == false)
                                {
                                    newShortCut = string.Concat(newShortCut, "C");
                                    isPivotClauseUsed = true;
                                    if (string.IsNullOrEmpty(pivotSQL) == false) { pivotSQL += " AND "; }
                                    pivotSQL = pivotSQL + DifferentiatorCell.Replace("{L}", newShortCut + "L").Replace("{P}", newShortCut + "P").Replace("{NEWPIVOT}", "{P}");
                                }
                            }
                        }
                    }
                    ste = ste.Parent;
                }
            }

			// The ancestor conditions must hold on a pivot row that references this lookup ID and
			// whose BINTYPE contains every bit of _LogicalBinaryType.
			if (isPivotClauseUsed == true ) {
                s = string.Concat(s, " AND EXISTS (SELECT 1 FROM ", Connection.TableShortCut(_PivotTable, "{P}"), " WHERE {L}.ID={P}.",
                    _FieldName, " AND ", pivotSQL, " AND ", 
                    Connection.FunctionExpansion(FunctionConversion.BitAnd, "{L}.BINTYPE", _LogicalBinaryType.ToString()), 
                    "=", _LogicalBinaryType.ToString(), " ) ");
			}

            q = q + s + Connection.MaxRecordClause(this._MaxAllowedRecords, MaxRecordClausePosition.WhereClause, true);
			// Placeholders are resolved only in the executed text; s keeps them because it is
			// embedded in select conditions that descendants rename.
			q = q.Replace("{P}", "P").Replace("{L}", "L").Replace("{NEWPIVOT}", "P");

			DataTable foundTable = null;
			DataTable cq = null;
			DataTable cq2 = null;

			// On a cache miss a derived result is tried: it needs a SPECIALADD table of pivot rows
			// and, unless an ancestor has an override score, an earlier EXPANDREUSE lookup table.
			if (Target.CachingConnection.HasCachedQuery(q) == false)
			{
				cq2=inContext.SimilarQueryManager.FindCloseQuery(inItem, "SPECIALADD:"); 
				if (cq2 != null) {
						if (CheckParentSelect == true)
						{
							cq = inContext.SimilarQueryManager.FindCloseQueryNoStack(inItem, "EXPANDREUSE:");
						}
						if (cq != null)
						{
							_Counter++;

							// Groups the reused lookup rows by ID, since one ID can appear under
							// several texts.
							Dictionary<int, List<DataRow>> cleanedList = new Dictionary<int, List<DataRow>>();
							foreach (DataRow dr in cq.Rows)
							{
								int v = Convert.ToInt32(dr["ID"]);
								if (!cleanedList.ContainsKey(v)) {
									cleanedList.Add(v, new List<DataRow>());
								}
								cleanedList[v].Add(dr);
							}

							foundTable = cq.Clone();
							List<DataRow> idsFound = new List<DataRow>();
							// Keeps the pivot rows whose field value is non-null and among those
							// IDs.
							foreach(DataRow dr in cq2.Rows) {
								if (dr.IsNull(_FieldName) == false) {
									int v = Convert.ToInt32(dr[_FieldName]);
									if (cleanedList.ContainsKey(v)) {
										idsFound.Add(dr);
									}
								}
							}

							// Each non-empty ancestor scores every remaining pivot row against the
							// item's parse text; a row scored zero or below by any ancestor is
							// dropped.
							StackElement parent = inItem.Parent;
							while (parent != null)
							{
								if (string.IsNullOrEmpty(parent.CurrentMatchString) == false)
								{
									for (int rem = idsFound.Count - 1; rem >= 0; rem--)
									{
										string text = inItem.NextParseString;
										if (parent.OwnerParser.StackElementScore(parent, idsFound[rem], ref text) <= 0) {
											idsFound.RemoveAt(rem);
										}
									}
								}
								parent = parent.Parent;
							}
							// Copies all lookup rows of each surviving ID once into a table with
							// the lookup schema, then caches it under q so the same query is
							// answered from the cache.
							List<int> itemsUsedToClear = new List<int>();
							foreach (DataRow dr in idsFound)
							{
								int v = Convert.ToInt32(dr[_FieldName]);
								if (itemsUsedToClear.Contains(v) == false)
								{
									foreach (DataRow dr1 in cleanedList[v])
									{
										DataRow newRow = foundTable.NewRow();
										newRow.ItemArray = dr1.ItemArray;
										foundTable.Rows.Add(newRow);
										itemsUsedToClear.Add(v);
									}
								}
							}
							Target.CachingConnection.AddQueryResultsToQueryCache(q, foundTable);
							if (LastTrace != null) { LastTrace.UsedDerivedDatabaseQuery(q, foundTable.Rows.Count); }
						}
					}
				
			}
			// Runs the query when neither the cache nor the derived path produced a table.
			if (foundTable == null) { foundTable = Target.CachingConnection.ExecuteDataTable(q); }

			if (foundTable.Rows.Count == 0)
			{
                if (LastTrace != null) { LastTrace.StackEntryRemoved(inItem, "DEADEND"); }
				inContext.DeadEndQueryManager.AddDeadEndBranch(inItem);
				return;
			}

			// A row count equal to the limit may be truncated, so IDs are only listed when it is
			// below.
			if (foundTable.Rows.Count != _MaxAllowedRecords) {
				//Add the node as being acceptible
				StackElement f = inItem.Clone();
				f.HasBeenExpanded = true;

				List<string> allowableIDs = new List<string>();
				foreach (DataRow r in foundTable.Rows)
				{
					// A row passes when its BINTYPE shares any bit with _LogicalBinaryType, or
					// always for -1; e.g. type 6 accepts BINTYPE 2. Fuzzy non-wildcard matches are
					// scored by similarity of the phrase to CLEAN_TEXT (column 0); others score
					// 100. Column 1 is the ID.
					if (((Convert.ToInt32(r["BINTYPE"]) & _LogicalBinaryType) > 0) || (_LogicalBinaryType == -1))
					{
						double score = 100;
						if (!wildcarded && inContext.IsFuzzyMatching) {
							score = TextAlgorithm.StringSimilarity(inItem.CurrentMatchString, r[0].ToString());
						}
						if (score > _MinScoreThreshold)
						{
							allowableIDs.Add(r[1].ToString());
							f.AddOptionScore(r[1].ToString(), score);
						}
					}
				}
				if (allowableIDs.Count == 0)
				{
                    inContext.DeadEndQueryManager.AddDeadEndBranch(inItem);
                    if (LastTrace != null) { LastTrace.StackEntryRemoved(inItem, "DEADEND"); }
                    return;
				}
				string sc="";
					// This is the table later EXPANDREUSE lookups in ExpandItem reuse.
					inContext.SimilarQueryManager.AddSimilarQuery(inItem, foundTable, "EXPANDREUSE:");
					// With few IDs a literal list; otherwise the lookup WHERE clause s is
					// embedded, still carrying its placeholders for later renaming.
					if (allowableIDs.Count < _MaxReselectInClause)
					{
						sc = "{NEWPIVOT}." + _FieldName + " IN (" + TextAlgorithm.CommaAppend(allowableIDs.ToArray()) + ")";
					}
					else
					{
                        sc = string.Concat("{NEWPIVOT}.", _FieldName, " IN (SELECT {L}.ID FROM ", Connection.TableShortCut(_LookupTable, "{L}"), 
							" ", s, " AND ",
                            Connection.FunctionExpansion(FunctionConversion.BitAnd, " {L}.BINTYPE", _LogicalBinaryType.ToString()), "=", _LogicalBinaryType.ToString(), ")");
					}

				f.SelectCondition = sc;

				// The first condition that is too vague or reports f fully matched decides: f is
				// pushed either marked fully matched, or unmarked followed by a fully matched
				// clone that then sits on top. If none applies, f is pushed unmarked.
				if (_CheckTerminationConditions!=null) {
					bool found = false;
					foreach (IsFullyMatchedCondition mtc in _CheckTerminationConditions) {
						if (mtc.EvaluateAsTooVague || mtc.IsFullyMatched(f)) {
							if (mtc.ContinueParsingEntry(f) == false) {
								f.IsFullyMatched = true;
								inCurrentParserStack.Push(f);
							}
							else {
								inCurrentParserStack.Push(f);
								StackElement f1 = f.Clone();
								f1.IsFullyMatched = true;
								inCurrentParserStack.Push(f1);
							}
							found = true;
							break;
						}
					}
					if (found == false) {
						inCurrentParserStack.Push(f);
					}
				}
				else {
                    inCurrentParserStack.Push(f);
				}
			}
			else if (inContext.IsFuzzyMatching == false) {
				//Add the node as being acceptible
				StackElement f = inItem.Clone();
				// Truncated exact or wildcard lookup: the clone gets a fixed score of 100, which
				// StackElementScore returns without checking rows, and a subquery condition. A
				// truncated fuzzy lookup pushes nothing and is not marked as a dead end.
				f.HasBeenExpanded = true;
				f.OverrideScore = 100;

                string sc = string.Concat("{NEWPIVOT}.", _FieldName, " IN (SELECT {L}.ID FROM ", Connection.TableShortCut(_LookupTable, "{L}"), 
					" ", s, " AND ",
                    Connection.FunctionExpansion(FunctionConversion.BitAnd, " {L}.BINTYPE", _LogicalBinaryType.ToString()), "=", _LogicalBinaryType.ToString(), ")");

				f.SelectCondition = sc;


                // Termination checks run here only when CheckVagueWildcardClausesForFullyMatched
                // is true and conditions exist; the same first-match rule as above then applies.
                if (_CheckVagueWildcardClausesForFullyMatched==false || _CheckTerminationConditions==null) {
                    inCurrentParserStack.Push(f);
                    return;
                }
                bool found = false;
                foreach (IsFullyMatchedCondition mtc in _CheckTerminationConditions)
                {
                    if (mtc.EvaluateAsTooVague || mtc.IsFullyMatched(f))
                    {
                        if (mtc.ContinueParsingEntry(f) == false)
                        {
                            f.IsFullyMatched = true;
                            inCurrentParserStack.Push(f);
                        }
                        else
                        {
                            inCurrentParserStack.Push(f);
                            StackElement f1 = f.Clone();
                            f1.IsFullyMatched = true;
                            inCurrentParserStack.Push(f1);
                        }
                        found = true;
                        break;
                    }
                }
                if (found == false)
                {
                    inCurrentParserStack.Push(f);
                }
			}
		}

		/// <summary>
		/// Builds the comma-separated SQL literal list for the IN clause; returns an empty string
		/// when there are no variations.
		/// </summary>
		private string FuzzyVariationForms(string inText)
		{
			string clause = "";
			List<string> variants = TextAlgorithm.GetFuzzyVariations(inText);
			foreach (string s in variants)
			{
				if (string.IsNullOrEmpty(clause) == false) { clause += ","; }
				clause += Connection.SqlStringExpression(s);
			}
			return clause;
		}

		/// <summary>
		/// Builds one pivot query from the SelectConditions of the item and its expanded ancestors
		/// and adds a record per row to FoundRecords. Returns true without adding records when a
		/// too-vague condition finds the item not fully matched or the count reaches
		/// _MaxAllowedResultSelect; returns false after adding records or when nothing matches, the
		/// latter also marking a dead end.
		/// </summary>
		public override bool ExpandItemAsResult(StackElement inItem, OperationContext inContext, List<Dictionary<string, object>> FoundRecords, DataColumnCollection inRequiredColumns)
		{
			if (_CheckTerminationConditions != null)
			{
				foreach (IsFullyMatchedCondition fmtc in _CheckTerminationConditions)
				{
					if (fmtc.EvaluateAsTooVague && (fmtc.IsFullyMatched(inItem) == false))
					{
						return true;
					}
				}
			}
			DataTable foundTable = null;
			Dictionary<string, string> actualMatch = new Dictionary<string, string>();
			Dictionary<string, string> originalColumnText = new Dictionary<string, string>();
			List<StackElement> toUse = new List<StackElement>();
			string SQLDifferentiatorSelectLogic = "";

            // q fetches the bound columns through the binding joins; qc gets the same WHERE clause
            // so the row count is known before fetching.
            string q = string.Concat(
                "SELECT ", 
                Connection.MaxRecordClause(this._MaxAllowedResultSelect, MaxRecordClausePosition.FollowingSelectStatement, false), 
                " ", 
                _BindColumnMappings.FieldSelectionList("{P}"), 
                "  FROM ", 
                Connection.TableShortCut(_PivotTable, "{P}"), 
                " ",
                _BindColumnMappings.ConstructInnerJoins("{P}", Connection), 
                " ");
			string qc = "SELECT COUNT(1) FROM " + Connection.TableShortCut(_PivotTable, "{P}") + " ";
            // For BDSODBC the limited SELECT 1 is wrapped later in SELECT COUNT(1), so the count
            // is taken over the limited rows.
            if (Connection.TypeOfConnection == ConnectionType.BDSODBC) {
                qc = "SELECT 1 FROM " + Connection.TableShortCut(_PivotTable, "{P}") + " ";
            }
			string s = "";
			List<object> CleaningParameters = new List<object>();

			// CELL SELECTION
			string SQLOtherSelectLogic = "";




			// Starts at the item itself, where ExpandItem starts at the parent.
			StackElement ste = inItem;
			string newShortCut = "C";



			// Expanded, non-empty elements go into toUse for row scoring. Low-content ancestors
			// add no SQL, but the item always does. Each used condition gets a new alias prefix as
			// in ExpandItem; a parser registered in InLineReplacementClauses has its condition
			// kept apart by letter instead of ANDed into the shared clause.
			while (ste != null)
			{
				if (ste.HasBeenExpanded == true && string.IsNullOrEmpty(ste.CurrentMatchString) == false)
				{
					toUse.Add(ste);
					if (ste.IsLowContentElement == false || ste == inItem)
					{
						if (ste.OwnerParser.RequiresClauseBuilding == false || ste == inItem)
						{
							newShortCut = string.Concat(newShortCut, "C");
							if (_InLineReplacementClauses.ContainsKey(ste.OwnerParser.ParserLetter.ToString())) { 
								//This parser has it's SQL 'embedded' in-line rather than contributing to the build of a larger clause
								originalColumnText.Add(ste.OwnerParser.ParserLetter.ToString(), ste.SelectCondition.Replace("{L}", newShortCut + "L").Replace("{P}", newShortCut + "P").Replace("{NEWPIVOT}", "{P}"));
							}
							else {
								//Most common - The SQL contributes to the larger clause that contains all Locator known Sql constraints
								if (string.IsNullOrEmpty(SQLOtherSelectLogic) == false) { SQLOtherSelectLogic += " AND "; }

								SQLOtherSelectLogic += ste.SelectCondition.Replace("{L}", newShortCut + "L").Replace("{P}", newShortCut + "P").Replace("{NEWPIVOT}", "{P}");
							}
						}
						else
						{
							string DifferentiatorCell = ste.OwnerParser.BuildReselectClause(inItem, ste, TypeOfReselectClause.ClauseUsedWhilstSelectingResult);
							if (string.IsNullOrEmpty(DifferentiatorCell) == false)
							{
								newShortCut = string.Concat(newShortCut, "C");
								DifferentiatorCell = DifferentiatorCell.Replace("{L}", newShortCut + "L").Replace("{P}", newShortCut + "P").Replace("{NEWPIVOT}", "{P}");

								if (_InLineReplacementClauses.ContainsKey(ste.OwnerParser.ParserLetter.ToString()))
								{
									//This parser has it's SQL 'embedded' in-line rather than contributing to the build of a larger clause
									originalColumnText.Add(ste.OwnerParser.ParserLetter.ToString(), DifferentiatorCell);
								}
								else
								{
									//Most common - The SQL contributes to the larger clause that contains all Locator known Sql constraints
									if (string.IsNullOrEmpty(SQLOtherSelectLogic) == false) { SQLOtherSelectLogic += " AND "; }
									SQLOtherSelectLogic += DifferentiatorCell;
								}
							}
							if (_CheckTerminationConditions != null)
							{
								// With termination conditions, a further reselect clause for the
								// picked item is collected and returned with each record under
								// ____LOCATOR___RESELECTDATA.
								DifferentiatorCell = ste.OwnerParser.BuildReselectClause(inItem, ste, TypeOfReselectClause.ClauseUsedWhilstExpandingPickedItem);
								if (string.IsNullOrEmpty(SQLDifferentiatorSelectLogic) == false && string.IsNullOrEmpty(DifferentiatorCell) == false)
								{ SQLDifferentiatorSelectLogic += " AND "; }
								SQLDifferentiatorSelectLogic += DifferentiatorCell;
							}
						}
					}
				}
				// Maps every element in the chain, expanded or not, from its placeholder to its
				// matched text; Dictionary.Add throws if two elements share a parser letter.
				actualMatch.Add("@@" + ste.OwnerParser.ParserLetter, ste.CurrentMatchString);
				ste = ste.Parent;
			}

			s += "WHERE (" + SQLOtherSelectLogic + ") " + (string.IsNullOrEmpty(_ExtraSelectResultItemClause) ? "" : " AND " + _ExtraSelectResultItemClause + " ") + Connection.MaxRecordClause(this._MaxAllowedResultSelect, MaxRecordClausePosition.WhereClause, true);

			// Each registered marker in the WHERE text is replaced by that parser's condition, or
			// removed when the parser contributed none in this chain.
			foreach (string parserPick in InLineReplacementClauses.Keys)
			{
				if (originalColumnText.ContainsKey(parserPick)) {
					s = s.Replace(InLineReplacementClauses[parserPick], originalColumnText[parserPick]);
				}
				else
				{
					s = s.Replace(InLineReplacementClauses[parserPick], "");
				}
			}

			q += s;

			q = q.Replace("{P}", "P").Replace("{L}", "L").Replace("{NEWPIVOT}", "P");

			qc += s;
			qc = qc.Replace("{P}", "P").Replace("{L}", "L").Replace("{NEWPIVOT}", "P");
            if (Connection.TypeOfConnection == ConnectionType.BDSODBC) {
                qc = string.Format("SELECT COUNT(1) FROM({0})", qc);
            }

			// A RESULTLOOKUP table recorded for a similar item is used only when the base class
			// allows full result tables.
			DataTable qcq = inContext.SimilarQueryManager.FindCloseQuery(inItem, "RESULTLOOKUP:");


			//Check to see if we can actually do more than find classification results
			//if not then we have to find a result set fully
			if (CanGetFullResultTable == false)
			{
				qcq = null;
			}


			if (qcq == null)
			{
				DataTable ExecuteResult = Target.CachingConnection.ExecuteDataTable(qc);

				// A count equal to the limit means too many rows, so nothing is fetched.
				if (Convert.ToInt32(ExecuteResult.Rows[0][0]) == _MaxAllowedResultSelect)
				{
					return true;
				}
				if (Convert.ToInt32(ExecuteResult.Rows[0][0]) == 0)
				{
					inContext.SimilarQueryManager.AddSimilarQuery(inItem, foundTable, "RESULTLOOKUP:");
					inContext.DeadEndQueryManager.AddDeadEndBranch(inItem);
					return false;
				}
				foundTable = Target.CachingConnection.ExecuteDataTable(q);
			}
			else
			{
				foundTable = qcq;
				if (CanGetFullResultTable == true)
				{
					// Reused tables get a ___LOCATOR__TYPEOFMATCH column set to 0 when it is
					// missing.
					if (foundTable.Columns.Contains("___LOCATOR__TYPEOFMATCH") == false)
					{
						foundTable.Columns.Add("___LOCATOR__TYPEOFMATCH", typeof(int));
						foreach (DataRow dr in foundTable.Rows)
						{
							dr["___LOCATOR__TYPEOFMATCH"] = 0;
						}
					}
					DataTable mismatchedTable = foundTable.Clone();
					mismatchedTable.Clear();
					// Keeps only the reused rows that every element in the chain still scores
					// above zero, each row scored from the item's parse text.
					foreach (DataRow dr in foundTable.Rows)
					{
						bool ok = true;
						string text = inItem.NextParseString;
						foreach (StackElement se in toUse)
						{
							if (se.OwnerParser.StackElementScore(se, dr, ref text) <= 0)
							{
								ok = false;
								break;
							}
						}
						if (ok)
						{
							mismatchedTable.Rows.Add(dr.ItemArray);
						}
					}
					foundTable = mismatchedTable;
				}
                if (LastTrace != null) { LastTrace.UsedDerivedDatabaseQuery(q, foundTable.Rows.Count); }
			}
			if (foundTable.Rows.Count == 0)
			{
				inContext.SimilarQueryManager.AddSimilarQuery(inItem, foundTable, "RESULTLOOKUP:");
				inContext.DeadEndQueryManager.AddDeadEndBranch(inItem);
				return false;
			}
			// Below the limit the rows are kept for later RESULTLOOKUP reuse, when allowed, and
			// each becomes a record; a null record is skipped.
			if (foundTable.Rows.Count != _MaxAllowedResultSelect)
			{
				if (CanGetFullResultTable == true)
				{
					inContext.SimilarQueryManager.AddSimilarQuery(inItem, foundTable, "RESULTLOOKUP:");
				}
 
				foreach (DataRow r in foundTable.Rows)
				{
					Dictionary<string, object> fr = BuildMatchedRecordFromRow(r, inRequiredColumns, actualMatch, SQLDifferentiatorSelectLogic);
					if (fr != null)
					{
						FoundRecords.Add(fr);
					}
				}
				return false;
			}

			return true;
		}

        /// <summary>
        /// Each required column's value comes from the binding mappings, given the row, the values
        /// unpacked from the compressed column (null when none is configured or the row's table
        /// lacks it) and the placeholder-to-text map; the reselect text goes under
        /// ____LOCATOR___RESELECTDATA, overwriting any column of that name.
        /// </summary>
        protected virtual Dictionary<string, object> BuildMatchedRecordFromRow(DataRow inRow, DataColumnCollection inBindColumns, Dictionary<string, string> inParserMatches, string sExtraReselect)
        {
            Dictionary<string, object> newMatch = new Dictionary<string, object>();

            Dictionary<string, object> uncompressedExtraValues = null;
			if (_CompressedField != null)
			{
                if (inRow.Table.Columns[_CompressedField.CompressedFieldName] == null)
                {
                    uncompressedExtraValues = null;
                }
                else
                {
                    uncompressedExtraValues = _CompressedField.ExtractFieldValues(inRow[_CompressedField.CompressedFieldName].ToString());
                }
			}
            foreach (DataColumn s in inBindColumns)
            {
                newMatch.Add(s.ColumnName, _BindColumnMappings.GetColumnValue(s.ColumnName, _CompressedField, inRow, uncompressedExtraValues, inParserMatches));
            }
            newMatch["____LOCATOR___RESELECTDATA"] = sExtraReselect;
            return newMatch;
        }

		public Dictionary<string, string> InLineReplacementClauses
		{
			get { return _InLineReplacementClauses; }
		}

		/// <summary>
		/// With no terms configured the answer is false. Wildcard phrases become an anchored regex
		/// with '*' as [A-Z0-9 ]* and '?' as [A-Z0-9 ], so "ST*" matches the term "STREET"; fuzzy
		/// matching compares every variation of each term with every variation of the phrase;
		/// otherwise plain string equality.
		/// </summary>
		public override bool IsLowContentCondition(StackElement inElement, OperationContext inContext)
		{
			if (_LowContentTerms == null) { return false; }
            string z = inElement.CurrentMatchString;
			if (z.IndexOfAny(StandardFieldParser.WildcardCharacters) > -1)
			{
				foreach (string accept in _LowContentTerms) {
					if (Regex.IsMatch(accept, "^" + inElement.CurrentMatchString.Replace("*", "[A-Z0-9 ]*").Replace("?", "[A-Z0-9 ]") + "$")) { return true; }
				}
			}
			else if (inContext.IsFuzzyMatching)
			{
				foreach (string source in _LowContentTerms)
				{
					foreach (string reference in TextAlgorithm.GetFuzzyVariations(source))
					{
						foreach (string match in TextAlgorithm.GetFuzzyVariations(inElement.CurrentMatchString)) {
							if (match == reference) { return true; }
						}
					}
				}
			}
			else
			{
				foreach (string accept in _LowContentTerms) {
					if (inElement.CurrentMatchString == accept) { return true; }
				}
			}
			return false;
		}

		/// <summary>
		/// Null disables the low-content check.
		/// </summary>
		public string[] LowContentTerms
		{
			get { return _LowContentTerms; }
			set { _LowContentTerms = value; }
		}

        /// <summary>
        /// A non-negative OverrideScore is returned as is; otherwise the element scores the
        /// record's value under the field column name, which must be present as a key.
        /// </summary>
        public override double StackElementScore(StackElement inItem, Dictionary<string, object> vals, ref string CurrentParsedEntry)
        {
            if (inItem.OverrideScore >= 0)
            {
                return inItem.OverrideScore;
            }
            //score for this entry and sample query, standard method is the leave the sample unchanged
            //If the parser has done something to the sample query for the search, only part of which the parser manages, then this function must be overidden
            return inItem.Score(vals[_FieldName].ToString());
        }

        /// <summary>
        /// Same rule as the dictionary overload, reading the field column from a DataRow; used when
        /// filtering reused tables.
        /// </summary>
        public override double StackElementScore(StackElement inItem, DataRow inRow, ref string CurrentParsedEntry)
        {
            if (inItem.OverrideScore >= 0)
            {
                return inItem.OverrideScore;
            }
            //score for this entry and sample query, standard method is the leave the sample unchanged
            //If the parser has done something to the sample query for the search, only part of which the parser manages, then this function must be overidden
            return inItem.Score(inRow[_FieldName].ToString());
        }
		#endregion
	}


}
