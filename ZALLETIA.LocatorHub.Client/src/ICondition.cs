/*
 * Declares a condition hook for match-related operations. Each ProceedWith method takes the same
 * arguments as the matching ILocator or IMergeableLocator operation, and each UseOperationResult
 * method takes that operation's result; both kinds return a bool.
 */
using System;

namespace ZALLETIA.LocatorHub.Client
{
    /// <summary>
    /// Defines the interface required to define a condition for match related operations
    /// </summary>
    public interface ICondition : IDisposable
    {
        /// <summary>
        /// Uses TypeOfCondition to say whether this condition applies before or after an operation
        /// runs.
        /// </summary>
        TypeOfCondition ConditionType{get;}
        bool ProceedWithMatch(string inMatchTerm, string inQuery, bool inUseFuzzySearch, string inPickedItem , int inReturnCoordinateSystem , string inCacheID);
        bool ProceedWithRectify(string inMatchTerm, string inQuery, bool inUseFuzzySearch, int inReturnCoordinateSystem);
        bool ProceedWithGeocode(string inMatchTerm, string inQuery, bool inUseFuzzySearch, int inReturnCoordinateSystem);
        bool ProceedWithMergedGeocode(string inMatchTerm, string inQuery, bool inUseFuzzySearch);
        bool ProceedWithMergedRectify(string inMatchTerm, string inQuery, bool inUseFuzzySearch);
        bool ProceedWithMergedMatch(string inMatchTerm, string inQuery, bool inUseFuzzySearch, string inPickedItem, string inCacheID, string inPresentationStyle);
        /// <summary>
        /// The result overloads cover only Match, Geocode and Rectify; ReverseGeocode and
        /// FetchRecord have none.
        /// </summary>
        bool UseOperationResult(MatchResult result);
        bool UseOperationResult(GeocodeResult result);
        bool UseOperationResult(RectifyResult result);
        bool UseOperationResultWithMergedGeocode(MergeableResult result);
        bool UseOperationResultWithMergedRectify(MergeableResult result);
        bool UseOperationResultWithMergedMatch(MergeableResult result);
        string ConditionDescription();
    }
}
