/*
 * Holds the outcome of geocoding one request: a result code, the located point, its match score,
 * the coordinate system details and a message. It is marked for both binary and XML serialization.
 */
using System.Xml.Serialization;

namespace ZALLETIA.LocatorHub.Client {
    [System.Serializable]
    [XmlType(Namespace = "http://www.zalletia.com/locatorhub")]
    [XmlRoot(Namespace = "http://www.zalletia.com/locatorhub")]
    public class GeocodeResult {
        private GeoCodeResultCodes _TypeOfResult;
        public GeoCodeResultCodes TypeOfResult {
            get { return _TypeOfResult; }
            set { _TypeOfResult = value; }
        }

        private Point _GeocodedLocation;
        public Point GeocodedLocation {
            get { return _GeocodedLocation; }
            set { _GeocodedLocation = value; }
        }

        /// <summary>
        /// Starts at -1 until a score is set. The public property is named GeocodedRecordScore, and
        /// that is the name XML serialization writes.
        /// </summary>
        private double _MatchedRecordScore = -1d;
        public double GeocodedRecordScore {
            get { return _MatchedRecordScore; }
            set { _MatchedRecordScore = value; }
        }

        private int _ReturnedCoordinateSystem = -1;
        public int ReturnedCoordinateSystem {
            get { return _ReturnedCoordinateSystem; }
            set { _ReturnedCoordinateSystem = value; }
        }

        private CoordinateProjectionStatus _CoordinateSystem 
            = CoordinateProjectionStatus.NotRequired;
        public CoordinateProjectionStatus CoordinateSystemStatus {
            get { return _CoordinateSystem; }
            set { _CoordinateSystem = value; }
        }

        /// <summary>
        /// Starts empty rather than null, so CustomMessage reads as an empty string when no message
        /// was set.
        /// </summary>
        private string _CustomMessage = "";
        public string CustomMessage {
            get { return _CustomMessage; }
            set { _CustomMessage = value; }
        }
    }
}
