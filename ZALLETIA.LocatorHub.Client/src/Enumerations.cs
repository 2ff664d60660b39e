using System;
using System.Xml.Serialization;

namespace ZALLETIA.LocatorHub.Client
{
    #region Operation Result Codes

    /// <summary>
    /// Defines the types of return value associated with a Geocode Result Code result
    /// </summary>
    [Serializable]
    [XmlType(Namespace = "http://www.zalletia.com/locatorhub")]
    public enum GeoCodeResultCodes
    {
        /// <summary>
        /// No member here has the value 0, so a default-initialised code matches no name.
        /// XmlSerializer writes enum members by name, so renaming one changes the serialized form.
        /// </summary>
        NoMatchTooVague = 1,
        NoMatchNoResult = 2,
        CustomMessage = 3,
        UnrecognisedTarget = 200,
        Error = 201,
        NotLicencedError = 202,
        LocatorDoesNotExist = 203,
        OperationCancelled = 204,
        GeocodeSuccessful = 300
    }

    /// <summary>
    /// Defines the types of return value associated with a Match Result Code result
    /// </summary>
    [Serializable]
    [XmlType(Namespace = "http://www.zalletia.com/locatorhub")]
    public enum MatchResultCodes
    {
        /// <summary>
        /// PickList is 0, so an unset MatchResultCodes reads as a pick list.
        /// </summary>
        PickList = 0,
        NoMatchTooVague = 1,
        NoMatchNoResult = 2,
        CustomMessage = 3,
        SingleMatch = 4,
        /// <summary>
        /// Not a hub answer: what a caller holds before any match has failed.
        /// </summary>
        NoFailure = 5,
        /// <summary>
        /// A GazOps locator's codes with no hub name: too many items or records, an error, no licence.
        /// </summary>
        TooManyItemResults = 6,
        TooManyRecordResults = 7,
        Error = 201,
        NotLicencedError = 202,
        /// <summary>
        /// Declaration order does not matter here; each code keeps its explicit value, the same as
        /// the same-named codes in the other result enums.
        /// </summary>
        CachedQueryResultsTimedOut = 700,
        UnrecognisedTarget = 200,
        LocatorDoesNotExist = 203,
        OperationCancelled = 204

    }

    /// <summary>
    /// Defines the types of return value associated with a FetchRecord Result Code result
    /// </summary>
    [Serializable]
    [XmlType(Namespace = "http://www.zalletia.com/locatorhub")]
    public enum FetchRecordResultCodes
    {
        GeneralErrorResult = 1,
        NoMatchNoResult = 2,
        SingleRecord = 100,
        ManyRecords = 101,
        UnrecognisedTarget = 200,
        LocatorDoesNotExist = 203,
        OperationCancelled = 204
    }

    /// <summary>
    /// Defines the types of return value associated with a Rectify Result Code result
    /// </summary>
    [Serializable]
    [XmlType(Namespace = "http://www.zalletia.com/locatorhub")]
    public enum RectifyResultCodes
    {
        NoMatchTooVague = 1,
        NoMatchNoResult = 2,
        CustomMessage = 3,
        SingleMatch = 4,
        UnrecognisedTarget = 200,
        Error = 201,
        NotLicencedError = 202,
        LocatorDoesNotExist = 203,
        OperationCancelled = 204
    }

    /// <summary>
    /// Defines the types of return value associated with a ReverseGeocode Result Code result
    /// </summary>
    [Serializable]
    [XmlType(Namespace = "http://www.zalletia.com/locatorhub")]
    public enum ReverseGeocodeResultCodes
    {
        NoMatchNoResult = 2,
        CustomMessage = 3,
        UnrecognisedTarget = 200,
        LocatorDoesNotExist = 203,
        OperationCancelled = 204,
        MethodNotSupported = 210,
        GeneralErrorResult = 1,
        InputPointCoordinateConversionFailed = 220,
        Successful = 300
    }

    /// <summary>
    /// Defines the coordinate projection status.
    /// </summary>
    [Serializable]
    [XmlType(Namespace = "http://www.zalletia.com/locatorhub")]

    public enum CoordinateProjectionStatus
    {
        NotRequired = 1,
        NotPossible = 2,
        NoProjectionEngineSupport = 3,
        /// <summary>
        /// Takes the value 4, following NoProjectionEngineSupport.
        /// </summary>
        Transformed,
        /// <summary>
        /// The status of a result whose coordinate system is not known (-1).
        /// </summary>
        Unknown
    }

    [Serializable]
    [XmlType(Namespace = "http://www.zalletia.com/locatorhub")]
    public enum CapabilitiesResultCodes
    {
        LocatorDoesNotExist = 203,
        OperationCancelled = 204,
        CapabilitiesListed = 500
    }
    #endregion

    #region Capabilities

    [Serializable]
    [XmlType(Namespace = "http://www.zalletia.com/locatorhub")]
    public enum RecordIdentifierType
    {
        LocatorFamilyId,
        LocatorId,
        DatasetFamilyId,
        DatasetId,
        Custom
    }

    [Serializable]
    [XmlType(Namespace = "http://www.zalletia.com/locatorhub")]
    public enum ReverseGeocodeLimit
    {
        // IMPORTANT
        // Do not change the numeric order of these enumeration values.

        NotApplicable,
        /// <summary>
        /// NotApplicable is 0, MaximumSearchRadius is 1, and each later member counts up by one,
        /// ending at LocatorOther = 5.
        /// </summary>
        MaximumSearchRadius,
        MaximumCount,
        LocatorMaximumSearchRadius,
        LocatorMaximumCount,
        LocatorOther
    }
    #endregion

    #region Field Enums
    /// <summary>
    /// Unknown is last, so default(LocatorColumnType) is Integer, not Unknown.
    /// </summary>
    public enum LocatorColumnType
    {
        Integer,
        Long,
        String,
        ByteArray,
        DateTime,
        Decimal,
        Byte,
        Double,
        Single,
        Short,
        Char,
        Point,
        Envelope,
        Boolean,
        /// <summary>
        /// Text kept apart from String by the kernel's compressed fields.
        /// </summary>
        Text,
        Unknown
    }
    #endregion

    #region Merged Locator Enums
    /// <summary>
    /// Apart from ReturnedMatchData, each code reuses a name and number found in MatchResultCodes.
    /// </summary>
    public enum MergeableResultCodes
    {
        NoMatchTooVague = 1,
        NoMatchNoResult = 2,
        CustomMessage = 3,
        CachedQueryResultsTimedOut = 700,
        UnrecognisedTarget = 200,
        LocatorDoesNotExist = 203,
        OperationCancelled = 204,
        ReturnedMatchData = 505
    }
    #endregion

    public enum DistanceUnits
    {
        /// <summary>
        /// Unknown is 0, so an unset unit reads as Unknown.
        /// </summary>
        Unknown,
        Inches,
        Points,
        Feet,
        Yards,
        Miles,
        NauticalMiles,
        Millimeters,
        Centimeters,
        Meters,
        Kilometers,
        DecimalDegrees,
        Decimeters, ASCII_Inch, ASCII_mm, ASCII_userunits
    }
}
