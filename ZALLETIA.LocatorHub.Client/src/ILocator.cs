using System;

namespace ZALLETIA.LocatorHub.Client
{
    /// <summary>
    /// Defines the interface required to implement a Locator
    /// </summary>
	public interface ILocator : IDisposable
    {
        MatchResult Match(string inMatchTerm, string inQuery, bool inUseFuzzySearch, string inPickedItem, Int32 inReturnCoordinateSystem, string inCacheID);
        /// <summary>
        /// Rectify and Geocode take Match's arguments without inPickedItem and inCacheID;
        /// ICondition receives the same values.
        /// </summary>
        RectifyResult Rectify(string inMatchTerm, string inQuery, bool inUseFuzzySearch, Int32 inReturnCoordinateSystem);

        /// <summary>
        /// Perform a ReverseGeocode.  
		/// All parameters are mandatory; you must supply values for all.
        /// </summary>
		/// <param name="point">Input point</param>
		/// <param name="inputCoordinateSystem">EPSG coordinate system code of input point</param>
		/// <param name="maximumSearchRadius">Optional maximum search radius around which results are to be returned.</param>
		/// <param name="distanceUnits">Distance units of <paramref name="maximumSearchRadius"/> parameter.</param>
		/// <param name="maximumCount">Optional maximum number of results to return about the nearest address.</param>
		/// <param name="returnCoordinateSystem">The coordinate system to convert any results into.
		/// 0 = no coordinate conversion - just return native locator coordinate system.</param>
		/// <returns>Reverse geocode results.</returns>
        ReverseGeocodeResult ReverseGeocode(string matchTerm, Point point, int inputCoordinateSystem, double maximumSearchRadius, DistanceUnits distanceUnits, int maximumCount, int returnCoordinateSystem);
        GeocodeResult Geocode(string inMatchTerm, string inQuery, bool inUseFuzzySearch, Int32 inReturnCoordinateSystem);
        /// <summary>
        /// inRecordIdType says how inRecordId is read: as a locator, dataset or family id, or a
        /// custom key.
        /// </summary>
        FetchRecordResult FetchRecord(string inMatchTerm, string inRecordId, RecordIdentifierType inRecordIdType, Int32 inReturnCoordinateSystem);
        LocatorCapabilities Capabilities();

    }
}
