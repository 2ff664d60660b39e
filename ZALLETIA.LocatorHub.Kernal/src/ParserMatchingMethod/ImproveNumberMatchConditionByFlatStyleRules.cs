/*
 * Rejects a candidate when the query puts a value right after one of the configured words and the
 * candidate contains that word but not the same word-and-value text. A value here is digits, a
 * single capital letter, or digits followed by a letter. The words come from the constructor list
 * plus their abbreviation variants. One regex is compiled per word per pattern and stored under
 * its pattern text. AllowCandidateMatch cleans both texts with TextAlgorithm.CleanForm and caches
 * the cleaned query under the raw query string.
 */
using System;
using System.Collections.Generic;
using ZALLETIA.LocatorHub.Framework.Text;
using System.Data;
using System.Text.RegularExpressions;

namespace ZALLETIA.LocatorHub.Kernal.ParserMatchingMethod
{
    public class ImproveNumberMatchConditionByFlatStyleRules : PostProcessCondition
    {
        /// <summary>
        /// Cleaned query texts, keyed by the raw query. Each distinct query adds an entry, and
        /// nothing in this class removes entries.
        /// </summary>
        Dictionary<string, string> cleanedQueryTexts = new Dictionary<string, string>();

        /// <summary>
        /// The leading and trailing spaces make each match a whole word. WORD is then followed by
        /// digits, by a single capital letter, or by digits with a letter.
        /// </summary>
        string[] _Forms = new string[] {
            @" WORD [0-9]+ ",
            @" WORD [A-Z] ",
            @" WORD [0-9]+[A-Z] "
        };
        string[] _Words;
        Dictionary<string, Regex> _RegularExpressions;
        
        public ImproveNumberMatchConditionByFlatStyleRules(string[] inWords, Abbreviations inAbbrevs)
        {
            _RegularExpressions = new Dictionary<string,Regex>();
            // Collects each input word and its abbreviation variants. A variant already in the
            // list is skipped.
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
            
            foreach(string word in _Words)
            {
                foreach(string form in _Forms)
                {
                    // The word is upper-cased and trimmed before it is substituted. For example,
                    // 'flat ' with the first pattern gives ' FLAT [0-9]+ '.
                    string regExp=form.Replace("WORD",word.ToUpper().Trim());
                    Regex regEx=new Regex(regExp);
                    // The key is the pattern text, which AllowCandidateMatch rebuilds in the same
                    // way to look up the regex.
                    _RegularExpressions.Add(regExp, regEx);
                }
            }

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
            string queryCondensed = "";

            if (!cleanedQueryTexts.ContainsKey(queryText))
            {
                queryCondensed = MakeMatchingQueryForm(queryText);
                cleanedQueryTexts.Add(queryText, queryCondensed);
            }
            else
            {
                queryCondensed = cleanedQueryTexts[queryText];
            }

            // The matched text is cleaned on every call; only the query side is cached.
            string matchedCondensed = MakeMatchingQueryForm(matchedText);
            foreach(string word in _Words)
            {
                bool foundQueryMatch=false;
                bool foundMatchedMatch=false;
                bool foundQueryWord=false;
                foreach (string form in _Forms)
                {
                    Regex regex = _RegularExpressions[form.Replace("WORD", word.ToUpper().Trim())];
                    // Padding with spaces lets the space-bounded patterns match at the very start
                    // or end of the text.
                    Match queryMatch = regex.Match(" "+queryCondensed + " ");
                    if (queryMatch.Success)
                    {
                        foundQueryMatch = true;
                    }
                    // This is a plain substring test on the upper-cased word, not a whole-word
                    // test, and it does not depend on the pattern. For example, 'FLAT' is also
                    // found inside 'FLATS'.
                    if (matchedCondensed.Contains(word.ToUpper()) == true)
                    {
                        foundQueryWord=true;
                    }

                    Match matchMatch = regex.Match(" "+matchedCondensed + " ");
                    // The candidate passes a pattern only if it matches the same text as the
                    // query. For example, ' FLAT 3 ' matches ' FLAT 3 ' but not ' FLAT 4 '.
                    if (matchMatch.Success && queryMatch.Value==matchMatch.Value)
                    {
                        foundMatchedMatch = true;
                    }
                }
                // There is a match in the query form, but not in the searched form, then 
                // its a fail if the word appears somewhere in the searched form.
                if (foundQueryMatch && ! foundMatchedMatch)
                {
                    // Example: query 'FLAT 3 HIGH ST' against candidate 'FLAT 4 HIGH ST' is
                    // rejected. Candidate '3 HIGH ST' lacks the word, so it is not rejected by
                    // this word.
                    if (foundQueryWord)
                    {
                        return false;
                    }
                }

            }
            // The candidate is allowed when no word caused a rejection, including when the query
            // contains no word-and-value pair at all.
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
