/*
 * Base for strategies that turn one candidate row into found records. It keeps the TargetLogic and
 * pick list level given at construction, and asks that target for its connection on every access
 * to Connection. Callers can set an extra clause, which SimpleExpandCandidateMatch ANDs into its
 * WHERE clause.
 */
#region Using Directives
using System.Collections.Generic;
using System.Data;

using ZALLETIA.LocatorHub.Framework.Connectivity;

#endregion

namespace ZALLETIA.LocatorHub.Kernal.ParserMatchingMethod
{
    public abstract class ExpandCandidateMatch
    {
        private TargetLogic _Target;
        private int _PickListLevel;

        public abstract bool ExpandItem(DataRow inRow, List<Dictionary<string, object>> FoundRecords, DataColumnCollection inRequiredColumns, OperationContext inContext);

        private string _ExtraSelectResultItemClause = "";

        public ExpandCandidateMatch(TargetLogic inLogic, int inPickListLevel)
        {
            _PickListLevel = inPickListLevel;
            _Target = inLogic;
        }

        protected DataConnection Connection { get { return Target.ConnectedDatabase(); } }

        protected TargetLogic Target { get { return _Target; } }

        public int PickListLevel { get { return _PickListLevel; } }

        public string ExtraSelectResultItemClause { get { return _ExtraSelectResultItemClause; } set { _ExtraSelectResultItemClause = value; } }
    }
}
