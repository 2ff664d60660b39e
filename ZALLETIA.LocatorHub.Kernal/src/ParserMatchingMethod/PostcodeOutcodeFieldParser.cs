using System;
using System.Data;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using ZALLETIA.LocatorHub.Framework.Text;

namespace ZALLETIA.LocatorHub.Kernal.ParserMatchingMethod
{
    // Parser for matching an outcode (first part of postcode)
    public class PostcodeOutcodeFieldParser : Parser
    {
        // The SQL string for generating the target output to be read by the parser.
        private string _PivotTable;

        private ReSelectionClauseLookup _SubClauseCondition;
        
        public PostcodeOutcodeFieldParser(ParserDiagnosticTrace inTrace, string inIdentity, TargetLogic inTargetLogic, char inLetter, double inFieldRelevance,
                string inPivotTable,
                ReSelectionClauseLookup inReselectionClauses)
            : base(inIdentity, inTargetLogic, inLetter, inFieldRelevance, inTrace)
        {
            _PivotTable=inPivotTable;

            _SubClauseCondition = inReselectionClauses;

        }

        public const int RecommendedMaxAllowedResultSelect = 2500;
        // Parse the given string.  The string is parsed based on part of the string
        // being the string that this parser will match the the database against.
        //
        // In this case:
        // * split the string into words
        // * for each possible replacement add to stack
        // * add non-match word(s) to stack
        public override void Parse(String MatchString, StackElement inParentElement, Stack<StackElement> inCurrentParserStack, OperationContext inContext)
        {
            List<StackElement> matchElements=new List<StackElement>();

            // Split the query text string into words
            String queryText=MatchString;
            // Splitting on single spaces means runs of spaces give empty words, which the regex
            // below never matches.
            string[] words = queryText.Split(' ');

            // Iterate through each option
            for (int i=0;i<words.Length;i++)
            {
                // Accepts two to four characters: a letter first, then letters or digits, with a
                // digit last on three- and four-character words, e.g. "SW1" or "EC1A". '*' and '?'
                // are wildcards and can stand in any position; the '/' in each class is also
                // accepted.
                if (Regex.IsMatch(words[i],
                    "^[A-Z/*/?][A-Z0-9/*/?][0-9/*/?]$|^[A-Z/*/?][A-Z0-9/*/?]$|^[A-Z/*/?][A-Z0-9/*/?][A-Z0-9/*/?][0-9/*/?]$"))
                {
                    // Each candidate consumes exactly one word, so the count passed is always 1.
                    MakeMatchElement(matchElements, inParentElement, words, i, 1, words[i]);
                }
            }
            // Match branches are pushed before the whole-string branch, so the unmatched branch
            // ends up on top of the stack.
            foreach (StackElement s in matchElements)
            {
                inCurrentParserStack.Push(s);
                if (LastTrace != null)
                {
                    LastTrace.StackEntryAdded(s);
                }
            }
            
            // Add rest of query to stack
            {
                // Branch where no word is taken as an outcode: the full string passes on with an
                // empty match and is marked as already expanded.
                StackElement newElement=new StackElement(MatchString, "", false, true, inParentElement, "", this);
                inCurrentParserStack.Push(newElement);
                if (LastTrace != null)
                {
                    LastTrace.StackEntryAdded(newElement);
                }
            }
        }

        // Helper function for building stack item
        private void MakeMatchElement(List<StackElement> inElements, StackElement inParentElement, String[] inQueryTextWords,
                        int inPosition, int inNumberWords, String inPostcode)
        {
            // Construct the remaining Parse String
            string newString="";
            // Rebuilds the string with the consumed word replaced by "@@" plus this parser's
            // letter, e.g. "10 SW1 HIGH ST" with letter P gives "10 @@P HIGH ST".
            for (int i=0;i<inQueryTextWords.Length;i++)
            {
                if (i==inPosition)
                {
                    if (!String.IsNullOrEmpty(newString)) newString+=" "; 
                    newString+="@@"+this.ParserLetter;
                }
                else if ((i<inPosition) || (i>=inPosition+inNumberWords))
                {
                    if (!String.IsNullOrEmpty(newString)) newString+=" "; 
                    newString+=inQueryTextWords[i];
                }
            }
            // Construct the stack for the parsed elements
            StackElement newElement=new StackElement(newString, inPostcode, false, false, inParentElement, "", this);
            inElements.Add(newElement);
        }

        // Add to stack all branches that match with the value replacement
        public override void ExpandItem(StackElement inItem, OperationContext inContext, Stack<StackElement> inCurrentParserStack)
        {
            
            // Skips the database round trip for branches already proven empty.
            if (inContext.DeadEndQueryManager.IsDeadEndBranch(inItem))
            {
                if (LastTrace!=null) LastTrace.StackEntryRemoved(inItem, "DEADEND (NO QUERY NEEDED)");
                return;
            }
 
            
            // Build the SQL select string to see if there are any records that match the new criteria.
            string sql="SELECT "+Connection.MaxRecordClause(1, ZALLETIA.LocatorHub.Framework.Connectivity.MaxRecordClausePosition.FollowingSelectStatement)+" 1 FROM "+this.Connection.TableShortCut(_PivotTable,"{P}")+" ";
            string whereclause="";
        
                whereclause="WHERE "+BuildPostcodeClause(inItem.CurrentMatchString)+Connection.MaxRecordClause(1, ZALLETIA.LocatorHub.Framework.Connectivity.MaxRecordClausePosition.WhereClause, true);
            sql+=whereclause;

            // Continue with expansion of clauses

            sql=sql.Replace("{P}","P").Replace("{L}","L").Replace("{NEWPIVOT}","P");

            // Run the query to get a true/false for dead end branch
            DataTable InitialResult=this.Target.CachingConnection.ExecuteDataTable(sql);
            if (InitialResult.Rows.Count==0)
            {
                // This is a dead end
                if (LastTrace!=null) LastTrace.StackEntryRemoved(inItem, "DEADEND");
                // Records the dead end so later branches with the same criteria return at the top
                // of this method.
                inContext.DeadEndQueryManager.AddDeadEndBranch(inItem);
                return;
            }

            // The original item is left unchanged; only the clone carries the condition and is
            // pushed. The clone shares the option score dictionary with the original.
            StackElement newElement=inItem.Clone();
            // The condition keeps the {NEWPIVOT} placeholder so BuildReselectClause can rename the
            // table alias later.
            newElement.SelectCondition=BuildPostcodeClause(inItem.CurrentMatchString);
            newElement.HasBeenExpanded=true;
            inCurrentParserStack.Push(newElement);
            
        }

        /// <summary>
        /// '*' becomes '%' and '?' becomes '_', so "SW*" gives a LIKE 'SW%' test and "SW1" gives an
        /// equality test.
        /// </summary>
        private string BuildPostcodeClause(string inPostcode)
        {
            // Replace '*' and '?' with SQL equivalents
            inPostcode=inPostcode.Replace('*','%');
            inPostcode=inPostcode.Replace('?','_');

            // If the select clause contains wildcards, then use a LIKE condition
            if (inPostcode.IndexOfAny(new char[] { '%', '_' })>=0)
            {
                return "( ("+Connection.LikeCondition("{NEWPIVOT}.OUTCODE",Connection.SqlStringExpression(inPostcode))+"))";
            }
            else
            {
                return "({NEWPIVOT}.OUTCODE = "+Connection.SqlStringExpression(inPostcode)+")";
            }
        }

        public override string BuildReselectClause(StackElement inRootElement, StackElement inClauseElement, TypeOfReselectClause inClausePurpose)
        {
            // Clauses are keyed by "@@" plus the letter of the root element's parser, not this
            // parser's letter; an empty result means no clause is configured.
            string subClause=_SubClauseCondition.GetClause("@@"+inRootElement.OwnerParser.ParserLetter, inClausePurpose);
            if (!String.IsNullOrEmpty(subClause))
            {
                // The seven-character "[[{P}]]" prefix marks a template whose postcode condition
                // must use the {P} alias instead of {NEWPIVOT}.
                if (subClause.StartsWith("[[{P}]]"))
                {
                    subClause=subClause.Substring(7);
                    subClause=subClause.Replace("<{POSTCODECONDITION}>", inClauseElement.SelectCondition.Replace("{NEWPIVOT}", "{P}"));
                }
                else
                {
                    subClause=subClause.Replace("<{POSTCODECONDITION}>", inClauseElement.SelectCondition);
                }
            }
            return subClause;
        }


        public override bool RequiresClauseBuilding
        {
            get
            {
                return true;
            }
        }
        // Scores according to how well the text entities match
        public override double StackElementScore(StackElement inItem, Dictionary<string,object> vals, ref String CurrentParsedEntry)
        {

            // The stored outcode is trimmed and upper-cased before comparing; the search text is
            // compared as it is.
            string postcode=vals["OUTCODE"].ToString().Trim().ToUpper();
            string searchMatch=inItem.CurrentMatchString;
            
            // Scoring is all or nothing: 100 on a match, else 0. Wildcards map to letters and
            // digits only, so "SW*" matches "SW1A" but not "SW".
            if (searchMatch.IndexOfAny(new char[] { '*', '?' })>=0)
            {
                // If there are wildcards in the search query, then perform a wildcard match against
                // the result.
                string RegEx="^"+searchMatch+"$";
                RegEx=RegEx.Replace("*","[A-Z0-9]*");
                RegEx=RegEx.Replace("?","[A-Z0-9]");
                return Regex.IsMatch(postcode, RegEx) ? 100 : 0;
            }
            else
            {
                return postcode==searchMatch ? 100 : 0;
            }
        }


        // Scores according to how well the text entities match
        public override double StackElementScore(StackElement inItem, DataRow inRow, ref String CurrentParsedEntry)
        {

            // Same scoring as the dictionary overload, for a DataRow source; keep the two in step.
            string postcode=inRow["OUTCODE"].ToString().Trim().ToUpper();
            string searchMatch=inItem.CurrentMatchString;

            if (searchMatch.IndexOfAny(new char[] { '*', '?' })>=0)
            {
                // If there are wildcards in the search query, then perform a wildcard match against
                // the result.
                string RegEx="^"+searchMatch+"$";
                RegEx=RegEx.Replace("*","[A-Z0-9]*");
                RegEx=RegEx.Replace("?","[A-Z0-9]");
                return Regex.IsMatch(postcode, RegEx) ? 100 : 0;
            }
            else
            {
                return postcode==searchMatch ? 100 : 0;
            }
        }
    }
}
