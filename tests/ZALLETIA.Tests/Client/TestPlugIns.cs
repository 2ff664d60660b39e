/*
 * Supplies the plug-in types that the client tests load: a locator that echoes its input, a
 * coordinate conversion that shifts points east, and a cache that reuses the desktop cache. Each
 * type carries a plug-in attribute naming its properties type; LocatorFactory finds the types by
 * that attribute and builds them with a properties object read from configuration.
 * EchoLocatorProperties shows the three ways a property is mapped: by an explicit name, through a
 * TypeConverter, and with no name given. EchoLocator only implements Match; every other operation
 * throws NotSupportedException.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Globalization;
using ZALLETIA.LocatorHub.Client;
using ZALLETIA.LocatorHub.Client.CacheEngine;
using ZALLETIA.LocatorHub.Client.Configuration;

namespace ZALLETIA.Tests.Client
{
    // The tests' own plug-ins: a locator, a coordinate conversion and a cache, as a plug-in folder holds them.

    public class PointTextConverter : TypeConverter
    {
        /// <summary>
        /// Casts value to string and parses it, so "1,2" gives Point(1, 2); a value that is not a
        /// string fails with InvalidCastException.
        /// </summary>
        public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
        {
            return Point.Parse((string)value);
        }

        /// <summary>
        /// Returns value.ToString() whatever destinationType or culture is asked for, so Point(1,
        /// 2) is written back as "1,2".
        /// </summary>
        public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType)
        {
            return value.ToString();
        }
    }

    public class EchoLocatorProperties : PlugInProperties
    {
        /// <summary>
        /// XmlSerializer needs a public parameterless constructor to deserialize this type in
        /// PlugInPropertiesTests.
        /// </summary>
        public EchoLocatorProperties() { }
        /// <summary>
        /// Hands the config to the base class, which fills the attributed properties below from it.
        /// </summary>
        public EchoLocatorProperties(PlugInSpecificConfig inConfig) : base(inConfig) { }

        [PlugInProperty("Prefix")]
        public string Prefix { get; set; }

        /// <summary>
        /// The named converter turns the stored text into a Point and writes it back as text.
        /// </summary>
        [PlugInProperty("Origin", typeof(PointTextConverter))]
        public Point Origin { get; set; }

        [PlugInProperty]
        public int Limit { get; set; }
    }

    /// <summary>
    /// The third argument is the type reported as PropertyDefinitionType when plug-ins are
    /// discovered in a folder.
    /// </summary>
    [LocatorPlugIn("Echo", "Answers every match with one record built from its properties", typeof(EchoLocatorProperties))]
    public class EchoLocator : ILocator
    {
        readonly EchoLocatorProperties _Props;
        readonly ICoordinateConversion _Conversion;
        readonly ICacheProvider _Cache;

        /// <summary>
        /// Used when the locator is built from configuration; it turns the config into
        /// EchoLocatorProperties and then delegates to the properties constructor.
        /// </summary>
        public EchoLocator(PlugInSpecificConfig inConfig, ICoordinateConversion inConversion, ICacheProvider inCache)
            : this(new EchoLocatorProperties(inConfig), inConversion, inCache) { }

        public EchoLocator(PlugInProperties inProperties, ICoordinateConversion inConversion, ICacheProvider inCache)
        {
            // The cast throws InvalidCastException if any other PlugInProperties type is passed
            // in.
            _Props = (EchoLocatorProperties)inProperties;
            _Conversion = inConversion;
            _Cache = inCache;
        }

        /// <summary>
        /// Returns a single match whose record holds NAME and LOC, and never searches for anything.
        /// </summary>
        public MatchResult Match(string inMatchTerm, string inQuery, bool inUseFuzzySearch, string inPickedItem, int inReturnCoordinateSystem, string inCacheID)
        {
            var rec = new LocatorMatchedRecord(new[] { new LocatorColumn("NAME", LocatorColumnType.String), new LocatorColumn("LOC", LocatorColumnType.Point) });
            rec.SetValue(0, _Props.Prefix + inMatchTerm);
            // Origin is treated as coordinate system 27700. With no conversion it is returned as
            // is; with ShiftConversion and Shift 10, Origin (1, 2) would come back as (11, 2).
            rec.SetValue(1, _Conversion == null ? _Props.Origin : _Conversion.ConvertToCoordinateSystem(_Props.Origin, 27700, inReturnCoordinateSystem));
            var res = new MatchResult { TypeOfResult = MatchResultCodes.SingleMatch, MatchedRecord = rec, ReturnedCoordinateSystem = inReturnCoordinateSystem };
            // Saves an empty DataSet only so the result carries a real cache id; with no cache,
            // CacheIdentifier is left unset.
            if (_Cache != null) res.CacheIdentifier = _Cache.SaveToCache(new DataSet());
            return res;
        }

        public RectifyResult Rectify(string inMatchTerm, string inQuery, bool inUseFuzzySearch, int inReturnCoordinateSystem) { throw new NotSupportedException(); }
        public ReverseGeocodeResult ReverseGeocode(string matchTerm, Point point, int inputCoordinateSystem, double maximumSearchRadius, DistanceUnits distanceUnits, int maximumCount, int returnCoordinateSystem) { throw new NotSupportedException(); }
        public GeocodeResult Geocode(string inMatchTerm, string inQuery, bool inUseFuzzySearch, int inReturnCoordinateSystem) { throw new NotSupportedException(); }
        public FetchRecordResult FetchRecord(string inMatchTerm, string inRecordId, RecordIdentifierType inRecordIdType, int inReturnCoordinateSystem) { throw new NotSupportedException(); }
        public LocatorCapabilities Capabilities() { throw new NotSupportedException(); }
        public void Dispose() { }
    }

    public class ShiftProperties : PlugInProperties
    {
        /// <summary>
        /// Only a config constructor is given, so this type is built from configuration and not by
        /// XmlSerializer.
        /// </summary>
        public ShiftProperties(PlugInSpecificConfig inConfig) : base(inConfig) { }

        [PlugInProperty("Shift")]
        public double Shift { get; set; }
    }

    [CoordinateConversionPlugIn("Shift", "Moves points east by a set distance", typeof(ShiftProperties))]
    public class ShiftConversion : ICoordinateConversion
    {
        readonly double _Shift;

        public ShiftConversion(PlugInProperties inProperties)
        {
            // The shift is read once, when the conversion is built; later changes to the
            // properties object do not affect it.
            _Shift = ((ShiftProperties)inProperties).Shift;
        }

        /// <summary>
        /// Both coordinate system codes are ignored; only X moves, so with Shift 2.5, (1, 2)
        /// becomes (3.5, 2).
        /// </summary>
        public Point ConvertToCoordinateSystem(Point inPoint, int inDataCoordinateSystem, int inReturnCoordinateSystem)
        {
            return new Point(inPoint.X + _Shift, inPoint.Y);
        }

        public Envelope ConvertToCoordinateSystem(Envelope inEnvelope, int inDataCoordinateSystem, int inReturnCoordinateSystem)
        {
            // Both X bounds move by the same amount, so the envelope keeps its width and its Y
            // bounds.
            return new Envelope(inEnvelope.XMin + _Shift, inEnvelope.YMin, inEnvelope.XMax + _Shift, inEnvelope.YMax);
        }

        public void Dispose() { }
    }

    /// <summary>
    /// Passes null for the properties type; its behaviour comes entirely from DefaultDesktopCache.
    /// </summary>
    [CacheEnginePlugIn("Session", "The desktop cache under another name", null)]
    public class SessionCache : DefaultDesktopCache
    {
        public SessionCache(PlugInProperties inProperties) : base(inProperties) { }
    }
}
