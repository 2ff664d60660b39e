/*
 * Carries one merge-ready result: a result code, the matched LocatorResultTable exposed as
 * TableData, an optional message, the number of the returned coordinate system and a cache
 * identifier string. It is a plain holder with no logic, and each property reads and writes its
 * own backing field.
 */
using ZALLETIA.LocatorHub.Client;

namespace ZALLETIA.LocatorHub.Client
{
    public class MergeableResult
    {
        MergeableResultCodes _TypeOfResult;
        LocatorResultTable _MatchedRecord;
        string _CustomMessage;
        int _ReturnedCoordinateSystem;
        string _CacheIdentifier;

        public MergeableResultCodes TypeOfResult
        {
            get { return _TypeOfResult; }
            set { _TypeOfResult = value; }
        }

        public LocatorResultTable TableData
        {
            get { return _MatchedRecord; }
            set { _MatchedRecord = value; }
        }

        public string CustomMessage
        {
            get { return _CustomMessage; }
            set { _CustomMessage = value; }
        }

        public int ReturnedCoordinateSystem
        {
            get { return _ReturnedCoordinateSystem; }
            set { _ReturnedCoordinateSystem = value; }
        }

        public string CacheIdentifier
        {
            get { return _CacheIdentifier; }
            set { _CacheIdentifier = value; }
        }
    }
}
