/*
 * Holds the outcome of a reverse geocode: a result code, the returned records, a limit code with a
 * readable reason, the coordinate projection status and a duplicate-location count. It is marked
 * for XML serialization under a fixed namespace. LimitReason falls back to a fixed text for the
 * Limit value when no reason is set. DuplicateLocationsTruncated is derived from the enclosing
 * count.
 */
using System.Xml.Serialization;

namespace ZALLETIA.LocatorHub.Client
{
    /// <summary>
    /// Result From <see cref="Locator.GeocodeLocation(Location inLocation, string inFreeFormatLocatorsToSearch, int inMaximumReturnedLocations)"/>
    /// </summary>
    [XmlRoot(Namespace = "http://www.zalletia.com/locatorhub")]
    public class ReverseGeocodeResult
    {
        ReverseGeocodeResultCodes _TypeOfResult;
        string _CustomMessage;
        ReverseGeocodeLimit _Limit;
        string _LimitReason;
        LocatorResultTable _Records;
        /// <summary>
        /// Defaults to NotRequired, and a result keeps that value unless a caller sets
        /// CoordinateSystemStatus.
        /// </summary>
        CoordinateProjectionStatus _CoordinateSystem = CoordinateProjectionStatus.NotRequired;
        /// <summary>
        /// Set only if the coordinates were reprojected
        /// </summary>
        int _ReturnedCoordinateSystem = -1;
        /// <summary>
        /// Zero by default, which leaves DuplicateLocationsTruncated false.
        /// </summary>
        int _DuplicateLocationsMaximumEnclosingCount;


        /// <summary>
        /// XmlSerializer needs this public parameterless constructor to create instances while
        /// reading.
        /// </summary>
        public ReverseGeocodeResult()
        { }

        /// <param name="typeOfResult"></param>
        public ReverseGeocodeResult(ReverseGeocodeResultCodes typeOfResult)
        {
            TypeOfResult = typeOfResult;
        }


        /// <param name="typeOfResult"></param>
        /// <param name="tableData"></param>
        /// <param name="limit"></param>
        public ReverseGeocodeResult(ReverseGeocodeResultCodes typeOfResult, LocatorResultTable tableData, ReverseGeocodeLimit limit)
        {
            TypeOfResult = typeOfResult;
            TableData = tableData;
            Limit = limit;
        }

        /// <param name="typeOfResult"></param>
        /// <param name="tableData"></param>
        /// <param name="limit"></param>
        /// <param name="limitReason"></param>
        public ReverseGeocodeResult(ReverseGeocodeResultCodes typeOfResult, LocatorResultTable tableData, ReverseGeocodeLimit limit, string limitReason)
        {
            TypeOfResult = typeOfResult;
            TableData = tableData;
            Limit = limit;
            LimitReason = limitReason;
        }

        public ReverseGeocodeResultCodes TypeOfResult
        {
            get { return _TypeOfResult; }
            set { _TypeOfResult = value; }
        }

        public string CustomMessage
        {
            get { return _CustomMessage; }
            set { _CustomMessage = value; }
        }

        public ReverseGeocodeLimit Limit
        {
            get { return _Limit; }
            set { _Limit = value; }
        }

        public string LimitReason
        {
            get
            {
                // An explicit non-empty reason always wins; with none stored, a Limit of
                // MaximumCount yields "Maximum count". Because the getter returns the fallback, an
                // XML round trip stores that text as an explicit reason.
                string reason = _LimitReason;
                if (string.IsNullOrEmpty(_LimitReason))
                {
                    // A Limit value that has no case here returns the stored null or empty value
                    // unchanged.
                    switch (_Limit)
                    {
                        case ReverseGeocodeLimit.NotApplicable:
                            reason = "No Limit Applies"; break;
                        case ReverseGeocodeLimit.LocatorMaximumCount:
                            reason = "Locator maximum count"; break;
                        case ReverseGeocodeLimit.LocatorMaximumSearchRadius:
                            reason = "Locator maximum search radius"; break;
                        case ReverseGeocodeLimit.LocatorOther:
                            reason = "Other locator limit"; break;
                        case ReverseGeocodeLimit.MaximumCount:
                            reason = "Maximum count"; break;
                        case ReverseGeocodeLimit.MaximumSearchRadius:
                            reason = "Maximum search radius"; break;                        
                    }
                }
                return reason;
            }
            // Setting null or an empty string restores the fallback text rather than clearing the
            // reason.
            set { _LimitReason = value; }
        }

        public LocatorResultTable TableData
        {
            get { return _Records; }
            set { _Records = value; }
        }

        public CoordinateProjectionStatus CoordinateSystemStatus
        {
            get { return _CoordinateSystem; }
            set { _CoordinateSystem = value; }
        }

        /// <summary>
        /// The coordinate system the returned coordinates are in, -1 unless they were reprojected.
        /// </summary>
        public int ReturnedCoordinateSystem
        {
            get { return _ReturnedCoordinateSystem; }
            set { _ReturnedCoordinateSystem = value; }
        }

        public int DuplicateLocationsMaximumEnclosingCount
        {
            get { return _DuplicateLocationsMaximumEnclosingCount; }
            set { _DuplicateLocationsMaximumEnclosingCount = value; }
        }

        /// <summary>
        /// Has no setter, so XmlSerializer does not write it. A count of 3 gives true, while 0 or a
        /// negative count gives false.
        /// </summary>
        public bool DuplicateLocationsTruncated
        {
            get { return this.DuplicateLocationsMaximumEnclosingCount > 0; }
        }
    }
}
