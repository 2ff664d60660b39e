/*
 * Checks the house value at the start of the query: a single letter, digits, or digits with a
 * letter, followed by a word of two or more capitals. When a candidate contains a configured word
 * followed by two values, the word and its first value are removed, and the query's value must
 * still appear as a separate token. The word list includes abbreviation variants. The cleaned
 * query is cached per raw query string.
 */
using System;
using System.Collections.Generic;
using ZALLETIA.LocatorHub.Framework.Text;
using System.Data;
using System.Text.RegularExpressions;

namespace ZALLETIA.LocatorHub.Kernal.ParserMatchingMethod
{
    public class ImproveNumberMatchConditionByStreetNumberOnlyRule : PostProcessCondition
    {
        Dictionary<string, string> cleanedQueryTexts = new Dictionary<string, string>();

        string[] _Words;
        
        public ImproveNumberMatchConditionByStreetNumberOnlyRule(string[] inWords, Abbreviations inAbbrevs)
        {
            List<string> perms = new List<string>();
            foreach (string wperm in inWords)
            {
                perms.Add(wperm);
                if (inAbbrevs != null)
                {
                    foreach (string wp in inAbbrevs.GenerateSubstitutedVariations(wperm))
                    {
                        if (!perms.Contains(wp))
                        {
                            perms.Add(wp);
                        }
                    }
                }
            }
            _Words = perms.ToArray();
        }

        public override TypeOfPostProcessCondition TypeOfCondition
        {
            get
            {
                return TypeOfPostProcessCondition.ExpandedRowOperation;
            }
        }

        public override bool AllowCandidateMatch(string queryText, string matchedText, DataRow dataRow, OperationContext context)
        {
            string queryCondensed = string.Empty;

            if (!cleanedQueryTexts.ContainsKey(queryText))
            {
                queryCondensed = MakeMatchingQueryForm(queryText);
                cleanedQueryTexts.Add(queryText, queryCondensed);
            }
            else
            {
                queryCondensed = cleanedQueryTexts[queryText];
            }

            List<string> queryNumbers = new List<string>();
            // The three query forms are tried in order. In the first one that matches, the first
            // token becomes the value or values the candidate must keep.
            Match ourMatch = Regex.Match(queryCondensed, "^[A-Z] [A-Z][A-Z]+");
            if (ourMatch.Success)
            {
                queryNumbers.Add(queryCondensed.Split(' ')[0]);
                
            }
            else
            {
                ourMatch = Regex.Match(queryCondensed, "^[0-9]+ [A-Z][A-Z]+");
                if (ourMatch.Success)
                {
                    queryNumbers.Add(queryCondensed.Split(' ')[0]);
                    // The second entry is a regex fragment, so query '12' also accepts '12A' in
                    // the candidate.
                    queryNumbers.Add(queryCondensed.Split(' ')[0]+@"[A-Z]");
                }
                else
                {
                    ourMatch = Regex.Match(queryCondensed, "^[0-9]+[A-Z] [A-Z][A-Z]+");
                    if (ourMatch.Success)
                    {
                        string OurVersion = queryCondensed.Split(' ')[0];
                        queryNumbers.Add(OurVersion);
                        // A query '12A' also accepts a plain '12' in the candidate.
                        queryNumbers.Add(OurVersion.Substring(0, OurVersion.Length-1));
                    }
                }
            }

            // A query that does not start with one of those forms gets no check here and is
            // allowed.
            if (queryNumbers.Count > 0)
            {
                string matchedCondensed = MakeMatchingQueryForm(matchedText);
                foreach (string word in _Words)
                {
                    // Only a candidate where a word is followed by two value tokens is examined,
                    // such as ' FLAT 3 12 HIGH ST '.
                    if (Regex.IsMatch(" "+matchedCondensed+" ", " "+word.ToUpper().Trim()+" (([0-9]+[A-Z])|([0-9]+)|([A-Z])) (([0-9]+[A-Z])|([0-9]+)|([A-Z])) "))
                    {
                        // Removes each word-and-first-value pair. For example, ' FLAT 3 12 HIGH ST
                        // ' becomes '  12 HIGH ST  ' after padding.
                        string RemovedCondensedForm = " "+Regex.Replace(" "+matchedCondensed+" ", " "+word.ToUpper().Trim()+" (([0-9]+[A-Z])|([0-9]+)|([A-Z])) ", " ")+" ";
                        bool foundQueryMatch=false;
                        foreach (string num in queryNumbers)
                        {
                            // Each query value is tested as a regex between spaces. Query '12 HIGH
                            // ST' passes against the example above. Query '3 HIGH ST' finds no ' 3
                            // ' once the pair is removed, so the candidate is rejected.
                            if (Regex.IsMatch(RemovedCondensedForm, " "+num+" "))
                            {
                                foundQueryMatch = true;
                            }
                        }
                        if (!foundQueryMatch)
                        {
                            return false;
                        }
                    }
                }
            }
            // The candidate is allowed when no word pair appears or when each word pair still
            // leaves a query value.
            return true;
        }

        /// <summary>
        /// Compute the search form of the search string
        /// </summary>
        /// <param name="queryText">The original string for searching</param>
        /// <returns>The search string in a matching format</returns>
        public string MakeMatchingQueryForm(string queryText)
        {
            return TextAlgorithm.CleanForm(queryText);
        }

    }
}
