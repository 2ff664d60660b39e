using System.Collections.Generic;

namespace ZALLETIA.LocatorHub.Client
{
    /// <summary>
    /// A class containing merge operation parameters
    /// <remarks>
    /// A class used to pass merge parameters to <see cref="MergeResults"/>. 
    /// </remarks> 
    /// </summary>
    public class MergeParameters
    {
        /// <summary>
        /// These lists are stored by reference, so changes made later by the caller are seen here.
        /// Null is accepted without any check.
        /// </summary>
        private List<string> _SupressionGazIds;
        private List<string> _MergeComparisonColumns;
        private bool _PopulateResolutionInMatch;

        /// <summary>
        /// Constructs a MergeParameters object
        /// </summary>
        /// <param name="supressionGazIds">A list of douplicate gazeterId's to supress
        /// Usaed by <see cref="MergeResults"/> to determine project results.</param>
        /// <param name="mergeComparisonColumns">One or more columns to use for comparison
        /// as part of the merge operation.
        /// Used internally by <see cref="MergeResults"/>
        /// </param>
        /// <param name="populateResolutionInMatch"><c>true</c> if the result resolution is to
        /// be populated (in the List of matched fields). Otherwise <c>false</c>.</param>
        public MergeParameters(List<string> supressionGazIds, List<string> mergeComparisonColumns, bool populateResolutionInMatch)
        {
            // Assignment goes through the properties, so any logic later added to the setters also
            // applies in the constructor.
            SupressionGazIds = supressionGazIds;
            MergeComparisonColumns = mergeComparisonColumns;
            PopulateResolutionInMatch = populateResolutionInMatch;
        }

        /// <summary>
        /// A list of douplicate gazeterId's to supress
        /// </summary>
        public List<string> SupressionGazIds
        {
            get { return _SupressionGazIds; }
            set { _SupressionGazIds = value; }
        }

        /// <summary>
        /// One or more columns to use for comparison
        /// as part of the merge operation.
        /// </summary>
        public List<string> MergeComparisonColumns
        {
            get { return _MergeComparisonColumns; }
            set { _MergeComparisonColumns = value; }
        }

        /// <summary>
        /// Populate the result resolution is the list of matched fields
        /// </summary>
        public bool PopulateResolutionInMatch
        {
            get { return _PopulateResolutionInMatch; }
            set { _PopulateResolutionInMatch = value; }
        }
    }

}
