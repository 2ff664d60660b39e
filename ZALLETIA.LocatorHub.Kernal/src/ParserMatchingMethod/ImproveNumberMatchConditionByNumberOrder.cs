/*
 * Rejects a candidate whose numbers appear in a different order from the query's numbers. Both
 * texts are cleaned with TextAlgorithm.CleanForm, with the cleaned query cached per raw query, and
 * then split on spaces. An all-digit token, or a digits-and-one-capital token, contributes its
 * digit part. Query numbers that also occur in the candidate must sit at non-decreasing positions
 * in the candidate's number list.
 */
using System;
using System.Collections.Generic;
using ZALLETIA.LocatorHub.Framework.Text;
using System.Data;
using System.Text.RegularExpressions;

namespace ZALLETIA.LocatorHub.Kernal.ParserMatchingMethod
{
    public class ImproveNumberMatchConditionByNumberOrder : PostProcessCondition
    {
        Dictionary<string, string> cleanedQueryTexts = new Dictionary<string, string>();

        /// <summary>
        /// Both patterns are anchored to match a whole token. A token like '12B' matches the second
        /// pattern and is reduced to '12'.
        /// </summary>
        Regex _NumberRegEx1 = new Regex(@"^[0-9]+$");
        Regex _NumberRegEx2 = new Regex(@"^[0-9]+[A-Z]$");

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

            string matchedCondensed = MakeMatchingQueryForm(matchedText);

            List<string> queryNumbers = ExtractNumbers(queryCondensed);
            List<string> matchedNumbers = ExtractNumbers(matchedCondensed);
            // Position of the previous query number found in the candidate list. It starts at -1
            // so the first number found is always in order.
            int lastmatch = -1;
            int ourmatch;

            // Trace: query '10 12 HIGH ST' gives [10, 12] and candidate '12 10 HIGH ST' gives [12,
            // 10]. 10 is at index 1, then 12 is at index 0, which is less than 1, so the candidate
            // is rejected. Query numbers absent from the candidate are skipped.
            foreach(string num in queryNumbers)
            {
                if(matchedNumbers.Contains(num))
                {
                    ourmatch = matchedNumbers.IndexOf(num);
                    if(ourmatch < lastmatch)
                    {
                        return false;
                    }
                    lastmatch = ourmatch;
                    // Marking the slot makes a repeated query number find the next occurrence. For
                    // example, query '5 5' against candidate numbers [5, 7, 5] finds index 0 and
                    // then index 2.
                    matchedNumbers[lastmatch] = "USED";
                }
            }

            return true;
        }

        /// <summary>
        /// Return a list of all numbers in the search string
        /// </summary>
        /// <param name="queryText"></param>
        /// <returns></returns>
        private List<string> ExtractNumbers(string queryText)
        {
            List<string> numbers = new List<string>();

            // Empty tokens from doubled spaces match neither pattern and are ignored.
            string[] words = queryText.Split(' ');
            foreach (string word in words)
            {
                if (_NumberRegEx1.IsMatch(word))
                {
                    numbers.Add(word);
                }
                else if (_NumberRegEx2.IsMatch(word))
                {
                    numbers.Add(word.Substring(0, word.Length - 1));
                }
            }
            return numbers;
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
