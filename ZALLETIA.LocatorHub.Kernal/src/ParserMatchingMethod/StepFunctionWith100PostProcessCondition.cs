/*
 * Applies the same margin filter as StepFunctionPostProcessCondition, but only when the best score
 * is 100 or more. Otherwise the table is returned unchanged.
 */
using System;
using System.Data;
using ZALLETIA.LocatorHub.Framework.Text;

namespace ZALLETIA.LocatorHub.Kernal.ParserMatchingMethod
{
    /// <summary>
    /// If the best score reaches 100, filter out anything that scores no more than MaxResult-difference
    /// </summary>
    public class StepFunctionWith100PostProcessCondition : PostProcessCondition
    {
        /// <summary>
        /// The margin in score points. The initial value of 10 is always replaced by the
        /// constructor.
        /// </summary>
        int difference = 10;

        public StepFunctionWith100PostProcessCondition(int inDifference)
        {
            this.difference = inDifference;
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
                double maxEntry = Convert.ToDouble(results.Compute("MAX(___LOCATOR___SCORE___)", ""));
                // A maximum above 100 also triggers the filter. For example, with a maximum of
                // 100, a difference of 5 and scores 100, 96 and 95, only the 95 row is removed
                // because 95 <= 95.
                if (maxEntry < 100) return results;
                // The loop runs backwards so that RemoveAt does not skip rows.
                for (int j = results.Rows.Count - 1; j >= 0; j--)
                {
                    if (((double)results.Rows[j]["___LOCATOR___SCORE___"]) <= maxEntry - difference)
                    {
                        results.Rows.RemoveAt(j);
                    }
                }
            }
            return results;
        }

        /// <summary>
        /// False means the filter can run without the rows having been expanded first.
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
