/*
 * Keeps only the rows that score within a margin of the best score: any row at or below the
 * maximum minus the difference is removed. For example, with a difference of 10 and scores 100, 91
 * and 90, the 90 row goes while 100 and 91 stay.
 */
using System;
using System.Data;
using ZALLETIA.LocatorHub.Framework.Text;

namespace ZALLETIA.LocatorHub.Kernal.ParserMatchingMethod
{
    /// <summary>
    /// Filter out anything that scores no more than MaxResult-difference
    /// </summary>
    public class StepFunctionPostProcessCondition : PostProcessCondition
    {
        /// <summary>
        /// The margin in score points. The initial value of 10 is always replaced by the
        /// constructor.
        /// </summary>
        int difference = 10;

        public StepFunctionPostProcessCondition(int inDifference)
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
                // The loop runs backwards so that RemoveAt does not skip rows.
                for (int j = results.Rows.Count - 1; j >= 0; j--)
                {
                    // The test is inclusive, so a difference of 0 or less removes every row,
                    // including the best one.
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
