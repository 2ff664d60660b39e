/*
 * Holds the outcome of a record fetch as an XML-serializable object: a result code, the table of
 * records and the coordinate system details.
 */
using System.Xml.Serialization;

namespace ZALLETIA.LocatorHub.Client {
    [XmlRoot(Namespace = "http://www.zalletia.com/locatorhub")]
    public class FetchRecordResult {
        private FetchRecordResultCodes _TypeOfResult;
        public FetchRecordResultCodes TypeOfResult {
            get { return _TypeOfResult; }
            set { _TypeOfResult = value; }
        }

        private LocatorResultTable _Records;
        /// <summary>
        /// XML serialization writes this under the property name TableData, not the field name.
        /// </summary>
        public LocatorResultTable TableData {
            get { return _Records; }
            set { _Records = value; }
        }

        /// <summary>
        /// Status starts as NotRequired and the returned coordinate system as -1, so an unset
        /// result still serializes with these values.
        /// </summary>
        private CoordinateProjectionStatus _CoordinateSystem = CoordinateProjectionStatus.NotRequired;
        public CoordinateProjectionStatus CoordinateSystemStatus {
            get { return _CoordinateSystem; }
            set { _CoordinateSystem = value; }
        }

        private int _ReturnedCoordinateSystem = -1;
        public int ReturnedCoordinateSystem {
            get { return _ReturnedCoordinateSystem; }
            set { _ReturnedCoordinateSystem = value; }
        }
    }
}
