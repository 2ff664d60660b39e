/*
 * Parser for text that matches nothing in the data. It proposes every run of one to three adjacent
 * words as its own match, replacing that run in the remaining text with "@@" plus its letter.
 * Parse adds abbreviation variants, lets the validation conditions remove invalid candidates, and
 * pushes the rest onto the shared stack. It then pushes one more element holding the whole input
 * with an empty match. Scoring returns a fixed 100, and ExpandItem re-queues only matches that are
 * exactly one of a fixed list of county names.
 */
#region Using Directives 
using System;
using System.Collections.Generic;
using System.Collections;
using System.Data;

using ZALLETIA.LocatorHub.Client;
using ZALLETIA.LocatorHub.DataManipulation;
using ZALLETIA.LocatorHub.Framework.Text;
using ZALLETIA.LocatorHub.Framework.Connectivity;
#endregion

namespace ZALLETIA.LocatorHub.Kernal.ParserMatchingMethod
{
    public class NonMatchingItemParser : Parser
    {
        private Abbreviations _Abbreviations;

        public NonMatchingItemParser(ParserDiagnosticTrace parserDiagnosticTrace, string identity, 
                                     TargetLogic targetLogic, char letter,
                                     ParseValidationCondition[] conditions):
            base(identity, targetLogic, letter, 10.0, parserDiagnosticTrace)
        {
            Conditions = conditions;
            // Abbreviations are loaded once per parser instance and reused by every
            // ExpandAbbreviations call.
            _Abbreviations = targetLogic.LoadedAbbreviations();
        }

        private ParseValidationCondition[] Conditions
        {
            get;
            set;
        }

        protected Abbreviations AbbreviationSubstitutions {get {return _Abbreviations;}}

        /// <summary>
        /// Expands the match string into a list of all reasonable parse combinations (ignoring some large number combos).
        /// </summary>
        /// <param name="MatchString">The parse string</param>
        /// <param name="IsFuzzy">Is the match able to be fuzzy matching or not?</param>
        /// <param name="inParentElement"></param>
        /// <returns></returns>
        protected List<StackElement> ExtractAllowedStackElements(string MatchString,bool IsFuzzy,
                                 StackElement inParentElement,int stopbeforewordCount,int maxwordcount)
        {
            List<StackElement> elements = new List<StackElement>();

            string strOriginalEntry = MatchString;
            StackElement see;
            // Words are split on single spaces, so two spaces in a row give an empty word that is
            // handled like any other.
            string[] words = strOriginalEntry.Split(new char[] { ' ' });
            bool skip = false;
            string combinestr = "";

            // Traced for "A B C" with maxwordcount 3 and stopbeforewordCount 0, the loops give, in
            // order, "A B @@L"/"C", "A @@L C"/"B", "@@L B C"/"A", "A @@L"/"B C", "@@L C"/"A B" and
            // "@@L"/"A B C", where L is the parser letter. That is every contiguous run, shortest
            // first, and rightmost first within each length.
            for (int wordloop = 1; wordloop <= maxwordcount; wordloop++)  // main loop for the number of words which we wish to combine
            {
                for (int loop = words.Length-1; loop >=0; loop--)
                {
                    // A run of wordloop words ending at index loop needs loop+1 words before it,
                    // so runs that would start before the first word are skipped.
                    if( loop+1 >= wordloop)
                    {
                        skip = false;
                        combinestr = "";
                        // The run is gathered backwards from its last word, prepending each word,
                        // so combinestr reads in the original order with a trailing space.
                        for (int wordidx = 0; wordidx <= wordloop - 1; wordidx++)
                        {
                            // A run may not include a "!" marker or a placeholder already left by
                            // another parser, so no match spans one.
                            if (words[loop - wordidx] == "!" || IsElementPlaceholder(words[loop - wordidx]))
                            {
                                skip = true;
                                break;
                            }
                            combinestr = words[loop - wordidx] + " " + combinestr;
                        }

                            if (!skip)
                            {
                                string newstr = "";
                                int contentcount = 0;
                                // Generate words prior to this combo of items
                                for (int loop2 = 0; loop2 <= loop - wordloop; loop2++)
                                {
                                    // Words before the run are copied, except a "!" directly in
                                    // front of the run, which is dropped. contentcount counts the
                                    // copied words that are not "!".
                                    if (words[loop2] != "!" || loop2 != loop - wordloop)
                                    {
                                        newstr = newstr + " " + words[loop2];
                                        if (words[loop2] != "!") { contentcount++; }
                                    }
                                }
                                // ParserLetter is a char, so this appends, for example, " @@L"
                                // where the run stood.
                                newstr = newstr + " @@" + ParserLetter;

                                for (int loop3 = loop + 1; loop3 <= words.Length - 1; loop3++)
                                {
                                    newstr = newstr + " " + words[loop3];
                                }

                                newstr = newstr.Trim();

                                // Only runs preceded by at least stopbeforewordCount real words
                                // are kept; Parse passes 0, which keeps every run.
                                if (contentcount >= stopbeforewordCount)
                                {
                                    see = new StackElement(newstr, combinestr.Trim(), false,false, inParentElement, "", this);
                                    elements.Add(see);
                                }
                            }
                    }
                }
            }

            return elements;
        }

        public override void ExpandItem(StackElement inItem, OperationContext inContext, System.Collections.Generic.Stack<ParserMatchingMethod.StackElement> inCurrentParserStack)
        {

#region UK counties
            // The county list is rebuilt on every call and compared with the whole current match
            // string, case and spacing included, so "KENT" hits but "Kent" or "KENT COUNTY" do
            // not.
            string[] countyNames = new string[] { "BEDFORDSHIRE", //UK_COUNTIES DBF
	"BERKSHIRE",
	"BLAENAU GWENT",
	"BORDERS",
	"BUCKINGHAMSHIRE",
	"CAMBRIDGESHIRE",
	"CARMARTHENSHIRE",
	"CEREDIGION",
	"CHESHIRE",
	"CONWY",
	"CORNWALL",
	"COUNTY ANTRIM",
	"COUNTY ARMAGH",
	"COUNTY DOWN",
	"COUNTY DURHAM",
	"COUNTY LONDONDERRY",
	"COUNTY TYRONE",
	"CUMBRIA",
	"DENBIGHSHIRE",
	"DERBYSHIRE",
	"DEVON",
	"DORSET",
	"DUMBARTON AND CLYDEBANK",
	"DUMFRIES AND GALLOWAY",
	"DYFED",
	"EAST AYRSHIRE",
	"EAST DUNBARTONSHIRE",
	"EAST RENFREWSHIRE",
	"EAST SUSSEX",
	"ESSEX",
	"FERMANAGH",
	"FIFE",
	"FLINTSHIRE",
	"GLAMORGAN",
	"GLOUCESTERSHIRE",
	"GRAMPIAN",
	"GREATER MANCHESTER",
	"GWENT",
	"GWYNEDD",
	"HAMPSHIRE",
	"HEREFORDSHIRE",
	"HERTFORDSHIRE",
	"INVERCLYDE",
	"ISLE OF WIGHT",
	"KENT",
	"LANCASHIRE",
	"LEICESTERSHIRE",
	"LINCOLNSHIRE",
	"MERSEYSIDE",
	"NORFOLK",
	"NORTH AYRSHIRE",
	"NORTH LANARKSHIRE",
	"NORTH YORKSHIRE",
	"NORTHAMPTONSHIRE",
	"NORTHUMBERLAND",
	"NOTTINGHAMSHIRE",
	"OXFORDSHIRE",
	"PEMBROKESHIRE",
	"POWYS",
	"RENFREWSHIRE",
	"RHONDDA CYNON TAFF",
	"SHROPSHIRE",
	"SOMERSET",
	"SOUTH AYRSHIRE",
	"SOUTH GLOUCESTERSHIRE",
	"SOUTH LANARKSHIRE",
	"SOUTH YORKSHIRE",
	"STAFFORDSHIRE",
	"SUFFOLK",
	"SURREY",
	"TAYSIDE",
	"TORFAEN",
	"TYNE & WEAR",
	"WARWICKSHIRE",
	"WEST LOTHIAN",
	"WEST MIDLANDS",
	"WEST SUSSEX",
	"WEST YORKSHIRE",
	"WILTSHIRE",
	"WORCESTERSHIRE"};
            List<string> counties = new List<string>(countyNames);
#endregion
            if (counties.Contains(inItem.CurrentMatchString))
            {
                // Only a county match is pushed back. It goes as a clone with IsFullyMatched
                // cleared, the always-true SQL condition "1=1", and HasBeenExpanded set. Any other
                // item leaves the stack unchanged.
                StackElement putBack = inItem.Clone();
                putBack.IsFullyMatched = false;
                putBack.SelectCondition = "1=1";
                putBack.HasBeenExpanded = true;
                inCurrentParserStack.Push(putBack); // put this back for later
            }
        }

        public override void Parse(string MatchString, StackElement inParentElement, Stack<StackElement> inCurrentParserStack, OperationContext inContext)
        {
            List<StackElement> posibles = new List<StackElement>();

            // Every run of one to three words is proposed, with no minimum number of words before
            // it.
            posibles = ExtractAllowedStackElements(MatchString, inContext.IsFuzzyMatching, inParentElement,0,3);

            // there may be offsets with spelling errors, abbreviations, and other stuff.
            // lets expand a few of the elements common alternatives
            posibles = ExpandAbbreviations(posibles); 

            // remove any of the combinations which are invalid
            posibles = RefineCombinations(posibles);

            // Each surviving candidate is pushed and, when a trace is attached, logged.
            foreach (StackElement newele in posibles)
            {
                inCurrentParserStack.Push(newele);
                if (LastTrace != null) { LastTrace.StackEntryAdded(newele); }
            }

            {  // lets assume that the whole thing is bad (stupid)
                // Because it is pushed last, this element sits on top of the stack, above every
                // run candidate. It has an empty match and the full input as its remaining text.
                StackElement s = new StackElement(MatchString, "", false, true, inParentElement, "", this);
                inCurrentParserStack.Push(s);
                if (LastTrace != null) { LastTrace.StackEntryAdded(s); }
            }
        }

        protected List<StackElement> ExpandAbbreviations(List<StackElement> inElements)
        {
            List<string> keys = new List<string>();
            List<StackElement> replacedelements = new List<StackElement>();

            foreach (StackElement el in inElements)
            {
                // The key "match:rest" drops a candidate identical to one already kept. Each
                // variant is keyed too, so no two output elements share both strings.
                if (!keys.Contains(el.CurrentMatchString + ":" + el.NextParseString))
                {
                    replacedelements.Add(el);
                    keys.Add(el.CurrentMatchString + ":" + el.NextParseString);
                    // In the output, each original comes just before its substituted variants,
                    // which are clones that differ only in CurrentMatchString.
                    List<string> possibles = _Abbreviations.GenerateSubstitutedVariations(el.CurrentMatchString);
                    foreach (string alternativeforms in possibles)
                    {
                        if (!keys.Contains(alternativeforms + ":" + el.NextParseString))
                        {
                            StackElement newone = el.Clone();
                            newone.CurrentMatchString = alternativeforms;
                            keys.Add(newone.CurrentMatchString + ":" + newone.NextParseString); // make sure we do not add defunct abbreviations
                            replacedelements.Add(newone);
                        }
                    }
                }
            }

            return replacedelements;
        }

        private List<StackElement> RefineCombinations(List<StackElement> elements)
        {
            if (Conditions != null)
            {
                // Walking backwards keeps RemoveAt from shifting the indices still to be visited.
                // The break stops after the first failed condition, so an element is removed only
                // once. The input list itself is changed and returned, and null Conditions leaves
                // it untouched.
                for (int loop = elements.Count - 1; loop >= 0; loop--)
                {
                    StackElement el = elements[loop];
                    foreach (ParseValidationCondition cond in Conditions)
                    {
                        if (!cond.IsValidEntry(el))
                        {
                            elements.RemoveAt(loop);
                            break;
                        }
                    }
                }
            }
            return elements;
        }

        private bool IsElementPlaceholder(string inText)
        {
            // True only for exactly three characters, "@@" then a letter: "@@P" passes, while
            // "@@1", "@@" and "@@PQ" do not.
            if (inText.Length != 3)
            {
                return false;
            }
            else
            {
                if (!inText.StartsWith("@@"))
                {
                    return false;
                }
                else
                {
                    if (!Char.IsLetter(inText[2]))
                    {
                        return false;
                    }
                    return true;
                }
            }
        }

        public override double StackElementScore(StackElement inItem, Dictionary<string, object> vals, ref string CurrentParsedEntry)
        {
            // Every match from this parser scores a flat 100, whatever its content.
            return 100.0;
        }
        public override double StackElementScore(StackElement inItem, DataRow inRow, ref string CurrentParsedEntry)
        {
            return 100.0;
        }
        public override bool ExpandItemAsResult(StackElement inItem, OperationContext inContext, List<Dictionary<string, object>> FoundRecords, DataColumnCollection inRequiredColumns)
        {
            // Reports success without adding any records to FoundRecords.
            return true;
        }
    }
}
