/*
 * Holds the per-request state that parsers share during one locator operation. The operation type,
 * fuzzy flag and original query are fixed at construction, and the cleaned query can be set later.
 * New dead-end, similar-query and vagueness helpers are created with the context. Compressed-field
 * expanders are cached by table name for the life of the context.
 */
#region Using Directives

using System.Collections.Generic;

using ZALLETIA.LocatorHub.Kernal.Diagnostics;
#endregion

namespace ZALLETIA.LocatorHub.Kernal.ParserMatchingMethod
{
    public class OperationContext
    {
        private TypeOfLocatorOperation _TypeOfOperation;
        private bool _IsFuzzyMatching;
        private string _OriginalQueryRequest;
        private string _CleanedQueryRequest;
        private DeadEndQueryManager _DeadEndQueryManager;
        private SimilarQueryManager _SimilarQueryManager;
        private VaguenessDetection _Vagueness;
        private Dictionary<string, ReselectCompressedField> _Compresses = new Dictionary<string, ReselectCompressedField>();

        public OperationContext(TypeOfLocatorOperation inTypeOfOperation, bool inIsFuzzy,
                                string inOriginalQuery )
        {
            _TypeOfOperation = inTypeOfOperation;
            _IsFuzzyMatching = inIsFuzzy;
            _OriginalQueryRequest = inOriginalQuery;
            _DeadEndQueryManager = new DeadEndQueryManager();
            _Vagueness = new VaguenessDetection();
            _SimilarQueryManager = new SimilarQueryManager();
        }

        public TypeOfLocatorOperation TypeOfOperation{get{return _TypeOfOperation;}}

        public bool IsFuzzyMatching{get{return _IsFuzzyMatching;}}

        public string OriginalQueryRequest{get{return _OriginalQueryRequest;}}
  
        /// <summary>
        /// Stays null until something sets it; the constructor does not derive it from the original
        /// query.
        /// </summary>
        public string CleanedQueryRequest{get{return _CleanedQueryRequest;}set{_CleanedQueryRequest = value;}}

        public DeadEndQueryManager DeadEndQueryManager{get{return _DeadEndQueryManager;}}
        public SimilarQueryManager SimilarQueryManager{get{return _SimilarQueryManager;}}

        public ReselectCompressedField FindCompressedFieldExpander(string inTableName, int inPartitionSize)
        {
            // The first call for a table fixes its partition size. Later calls for the same table
            // get that same expander, even when they pass a different size.
            if (!_Compresses.ContainsKey(inTableName))
            {
                _Compresses.Add(inTableName, new ReselectCompressedField(inTableName,inPartitionSize));
            }
            return _Compresses[inTableName];
        }

        public VaguenessDetection Vagueness { get { return _Vagueness; } }
    }
}
