using System.Collections.Generic;
using ZALLETIA.LocatorHub.DataManipulation;


namespace ZALLETIA.LocatorHub.Kernal.ParserMatchingMethod
{
    /// <summary>
    /// This class is used to confirm a given result candidate.
    /// </summary>
    public abstract class ConfirmCandidateCondition
    {
        /// <summary>
        /// Confirms a result set in memory
        /// </summary>
        /// <param name="inElement">StackElement of found candidate set.</param>
        /// <param name="op">Current kernal OperationContext</param>
        /// <param name="row">In memory candidate to be validated.</param>
        /// <returns></returns>
        public abstract bool IsValidMatch(StackElement inElement, OperationContext op, Dictionary<string, object> row);
    }
}
