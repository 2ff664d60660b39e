using System.Data;
using ZALLETIA.LocatorHub.Framework.Text;

namespace ZALLETIA.LocatorHub.Kernal.ParserMatchingMethod
{
    /// <summary>
    /// Base for result filters. Row checks use AllowCandidateMatch and table checks use
    /// FilterTable; both defaults accept everything.
    /// </summary>
    public abstract class PostProcessCondition
    {

        // Determines whether the row contains an acceptabel match
        public virtual bool AllowCandidateMatch(string inQueryForm, string inMatchedForm, DataRow inRow, OperationContext inContext)
        {
            return true;
        }


        // Allows filtering results based on the result table
        public virtual DataTable FilterTable(DataTable inResultTable, OperationContext inContext)
        {
            return inResultTable;
        }

        /// <summary>
        /// Defines whether the query condition can only be applied after expanding, or can be 
        /// tested before that.
        /// </summary>
        public virtual bool MustHaveBeenExpanded
        {
            // Defaults to requiring expansion first; table filters override this to false.
            get { return true; }
        }

        public abstract TypeOfPostProcessCondition TypeOfCondition
        {
            get;
        }
    }
}
