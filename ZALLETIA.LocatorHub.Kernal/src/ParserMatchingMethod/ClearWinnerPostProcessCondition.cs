/*
 * Keeps only the perfect matches when the highest ___LOCATOR___SCORE___ in a result table is
 * exactly 100, by removing every row that scores below it. If the top score is anything else, the
 * table comes back unchanged.
 */
using System;
using System.Data;

namespace ZALLETIA.LocatorHub.Kernal.ParserMatchingMethod
{
    /// <summary>
    /// Filter out anything that doesn't have the maximum score, if the max score is exactly 100.
    /// </summary>
    public class ClearWinnerPostProcessCondition : PostProcessCondition
    {

        public override TypeOfPostProcessCondition TypeOfCondition
        {
            get
            {
                return TypeOfPostProcessCondition.TableOperation;
            }
        }
        public override DataTable FilterTable(DataTable results, OperationContext inContext)
        {
            if (results.Rows.Count > 0)
            {
                // DataTable.Compute takes the maximum over all rows, because the empty filter
                // string selects every row.
                double maxEntry = Convert.ToDouble(results.Compute("MAX(___LOCATOR___SCORE___)", ""));
                if (maxEntry == 100)
                {
                    // The loop runs from the last row so that RemoveAt never shifts a row that has
                    // not been visited yet. For example, scores 100, 100 and 95 leave the two 100
                    // rows.
                    for (int j = results.Rows.Count - 1; j >= 0; j--)
                    {
                        if (((double)results.Rows[j]["___LOCATOR___SCORE___"]) != maxEntry)
                        {
                            results.Rows.RemoveAt(j);
                        }
                    }
                }
            }
            return results;
        }

        public override bool MustHaveBeenExpanded
        {
            get
            {
                return false;
            }
        }
    }
}
