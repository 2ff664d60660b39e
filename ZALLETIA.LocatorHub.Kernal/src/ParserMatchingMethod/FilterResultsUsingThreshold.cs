/*
 * Drops every result row whose score is below a threshold fixed at construction. Rows that score
 * exactly the threshold are kept.
 */
using System.Data;
using ZALLETIA.LocatorHub.Framework.Text;

namespace ZALLETIA.LocatorHub.Kernal.ParserMatchingMethod
{
    /// <summary>
    /// Filter out anything that scores less than a given theshold score
    /// </summary>
    public class FilterResultsUsingThreshold : PostProcessCondition
    {
        /// <summary>
        /// The minimum score that is kept. It is compared with the double score column, so a
        /// threshold of 70 keeps 70.0 and removes 69.5.
        /// </summary>
        int _ThresholdScore;
        
        public FilterResultsUsingThreshold(int threshold)
        {
            _ThresholdScore = threshold;
        }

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
                // The loop runs backwards so that removing a row does not skip the row that slides
                // into its place.
                for (int j = results.Rows.Count - 1; j >= 0; j--)
                {
                    if (((double)results.Rows[j]["___LOCATOR___SCORE___"]) < _ThresholdScore)
                    {
                        results.Rows.RemoveAt(j);
                    }
                }
            }
            return results;
        }

        /// <summary>
        /// False means this filter can run without the rows having been expanded first.
        /// </summary>
        public override bool MustHaveBeenExpanded
        {
            get
            {
                return false;
            }
        }
    }
}
