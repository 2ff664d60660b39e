using System;
using System.Xml.Serialization;

namespace ZALLETIA.LocatorHub.Client
{
    /// <summary>
    /// Defaults mark fields as unset: a score of -1.0, a coordinate system of -1, and a status of
    /// NotRequired.
    /// </summary>
    [XmlType(Namespace = "http://www.zalletia.com/locatorhub", TypeName = "RectifyResult")]
    [XmlRoot(Namespace = "http://www.zalletia.com/locatorhub")]
    [Serializable()]
    public class RectifyResult
    {
        private RectifyResultCodes _TypeOfResult;
        private LocatorMatchedRecord _MatchedRecord;
        private double _MatchedRecordScore = -1.0;
        /// <summary>
        /// -1 means no coordinate system has been set.
        /// </summary>
        private int _ReturnedCoordinateSystem = -1;
        private string _CustomMessage = "";        
        private CoordinateProjectionStatus _CoordinateSystem = CoordinateProjectionStatus.NotRequired;

        public RectifyResult()
        {
        }

        public RectifyResultCodes TypeOfResult
        {
            get
            {
                return _TypeOfResult;
            }
            set
            {
                _TypeOfResult = value;
            }
        }

        public double RectifyRecordScore
        {
            get
            {
                return _MatchedRecordScore;
            }
            set
            {
                _MatchedRecordScore = value;
            }
        }


        
        public LocatorMatchedRecord MatchedRecord
        {
            get
            {
                return _MatchedRecord;
            }
            set
            {
                _MatchedRecord = value;
            }
        }

        public string CustomMessage
        {
            get
            {
                return _CustomMessage;
            }
            set
            {
                _CustomMessage = value;
            }
        }

        public int ReturnedCoordinateSystem
        {
            get
            {
                return _ReturnedCoordinateSystem;
            }
            set
            {
                _ReturnedCoordinateSystem = value;
            }
        }

        
        /// <summary>
        /// Gets the projection status of the returned coordinate.
        /// </summary>
        /// <remarks>
        /// If the result of a default locator configuration yields
        /// a coordinate that is a different spatial reference than the 
        /// requested spatial reference, the status (event) called coordinate
        /// projection event is needed so the client application is
        /// informed.
        /// 
        /// This property indicates the ocurence and result of such an event.
        /// 
        /// </remarks>
        public CoordinateProjectionStatus CoordinateSystemStatus
        {
            get
            {
                return _CoordinateSystem;
            }
            set
            {
                _CoordinateSystem = value;
            }
        }

    }

}
