/*
 * Provides a locator plug-in with one target, POSTCODE, whose id is turned into a
 * PostcodeTableTarget. The target reuses the postcode matching method and maps TargetLogic's
 * reverse geocode table and column overrides onto the base class's table and column names, so the
 * distance query reads the same table as matching.
 */
using System.Data;
using ZALLETIA.LocatorHub.Client;
using ZALLETIA.LocatorHub.Client.Configuration;
using ZALLETIA.LocatorHub.Kernal;
using ZALLETIA.LocatorHub.Kernal.Configuration;
using ZALLETIA.LocatorHub.Kernal.PostcodeMatchingMethod;

namespace ZALLETIA.LocatorHub.Examples.PostcodeLocator
{
    /// <summary>
    /// A locator plug-in over a table of postcodes with eastings and northings (POSTCODES in the
    /// database its properties name); it serves one target, POSTCODE.
    /// </summary>
    [LocatorPlugIn("Postcode Table Locator", "Finds postcodes in a table of eastings and northings", typeof(PostcodeLocatorProperties))]
    public class PostcodeTableLocator : LocatorBase
    {
        public PostcodeTableLocator(PlugInSpecificConfig inLocatorConfiguration, ICoordinateConversion inCoordinateConvertionMechanism, ICacheProvider inCacheProvider)
            : base(inLocatorConfiguration, inCoordinateConvertionMechanism, inCacheProvider)
        {
        }

        protected override void Init()
        {
            SupportedTargetElements.Add(new TargetElementDefinition("POSTCODE", "Postcode", "Postcode"));
            CoordinateSystem = 27700;
        }

        protected override TargetLogic InstantiateTarget(string inTargetID)
        {
            // Any other target id gives null.
            if (inTargetID == "POSTCODE")
                return new PostcodeTableTarget();
            return null;
        }
    }

    public class PostcodeLocatorProperties : PlugInProperties
    {
        public PostcodeLocatorProperties() { }
        public PostcodeLocatorProperties(PlugInSpecificConfig inConfig)
            : base(inConfig)
        {
        }

        [PlugInProperty("ConnectionString")]
        [DatabaseConnectionString]
        public string ConnectionString { get; set; } = "";

        [PlugInProperty("AbbreviationsFile")]
        [AbbeviationsFilePath]
        public string AbbreviationsFile { get; set; } = "";
    }

    /// <summary>
    /// The postcode matching method over POSTCODES, with reverse geocoding by distance.
    /// </summary>
    internal class PostcodeTableTarget : PostcodeMatchingMethodTargetLogic
    {
        public PostcodeTableTarget()
            : base("POSTCODES", false, "EASTING", "NORTHING", "POSTCODE", "")
        {
        }

        public override ReverseGeocodeResult ReverseGeocode(Point point, double maximumSearchRadius, DistanceUnits distanceUnits, int maximumCount)
        {
            // Reverse geocoding is exposed by passing the same arguments to PerformReverseGeocode.
            return PerformReverseGeocode(point, maximumSearchRadius, distanceUnits, maximumCount);
        }

        /// <summary>
        /// CreateReverseGeocodeQuery reads B.X, B.Y and the family id column from this table. With
        /// these overrides, the postcode column fills LOCATOR_FAMILY_ID in each result row.
        /// </summary>
        protected override string ReverseGeocodeTableName { get { return TableName; } }
        protected override string XFieldName { get { return XColumnName; } }
        protected override string YFieldName { get { return YColumnName; } }
        protected override string FamilyIdFieldName { get { return PostcodeColumnName; } }

        protected override string GenerateFullRowDescription(DataRow inMatchedRecord, string inMultiLineSeparator)
        {
            // The family id column holds the postcode, so the description is just the postcode.
            return inMatchedRecord[Fields_LocatorFamilyID].ToString();
        }
    }
}
