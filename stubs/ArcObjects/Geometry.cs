// Stand-in for ArcObjects' ESRI.ArcGIS.Geometry (ArcObjects can't be had): the points, envelopes,
// polylines and spatial references 010 uses, holding their values. Project and ProjectEx do
// nothing between equal spatial references and hand the arithmetic between 27700, 4326 and
// 3857/102100/102113 to ProjNET (NuGet).
using System;
using System.Collections.Generic;
using System.Linq;
using ESRI.ArcGIS.esriSystem;
using ProjNet.CoordinateSystems;
using ProjNet.CoordinateSystems.Transformations;

namespace ESRI.ArcGIS.Geometry
{
    public enum esriTransformDirection
    {
        esriTransformForward = 0,
        esriTransformReverse = 1
    }

    public interface ISpatialReference
    {
        int FactoryCode { get; }
    }

    public interface IGeoTransformation
    {
    }

    public interface ICompositeGeoTransformation : IGeoTransformation
    {
        void Add(esriTransformDirection direction, IGeoTransformation transformation);
    }

    public interface ISpatialReferenceFactory2
    {
        ISpatialReference CreateSpatialReference(int srID);

        IGeoTransformation CreateGeoTransformation(int gtType);
    }

    public interface IGeometry
    {
        IEnvelope Envelope { get; }

        ISpatialReference SpatialReference { get; set; }

        void Project(ISpatialReference newReferenceSystem);
    }

    public interface IGeometry2 : IGeometry
    {
        void ProjectEx(ISpatialReference newReferenceSystem, esriTransformDirection direction, IGeoTransformation geoTransformation, bool bAngularDensify, double maxSegmentLength, double maxDeviation);
    }

    public interface IPoint : IGeometry
    {
        double X { get; set; }

        double Y { get; set; }

        double Z { get; set; }

        void PutCoords(double X, double Y);
    }

    public interface IEnvelope : IGeometry
    {
        double XMin { get; }

        double YMin { get; }

        double XMax { get; }

        double YMax { get; }

        double Width { get; }

        double Height { get; }

        IPoint LowerLeft { get; }

        void PutCoords(double XMin, double YMin, double XMax, double YMax);

        void CenterAt(IPoint p);
    }

    public interface IPointCollection
    {
        void AddPoint(IPoint inPoint, ref object before, ref object after);
    }

    internal class SpatialReference : ISpatialReference
    {
        public int FactoryCode { get; internal set; }
    }

    /// <summary>A geographic transformation known by its factory code (1314 shifts OSGB 1936 to WGS 1984).</summary>
    internal class GeoTransformation : IGeoTransformation
    {
        internal int Code;
    }

    public class CompositeGeoTransformationClass : ICompositeGeoTransformation
    {
        internal readonly List<IGeoTransformation> Steps = new List<IGeoTransformation>();

        /// <summary>
        /// The direction argument is ignored: steps are only recorded, in order, for Projection to
        /// look through for 1314, whereas ArcObjects runs each step forward or reversed as it is
        /// told.
        /// </summary>
        public void Add(esriTransformDirection direction, IGeoTransformation transformation) { Steps.Add(transformation); }
    }

    public class SpatialReferenceEnvironmentClass : ISpatialReferenceFactory2
    {
        /// <summary>
        /// Any code is accepted and kept as given, so an unknown one fails only when something is
        /// projected; ArcObjects rejects a factory code it does not know here, with an exception.
        /// </summary>
        public ISpatialReference CreateSpatialReference(int srID) { return new SpatialReference { FactoryCode = srID }; }

        public IGeoTransformation CreateGeoTransformation(int gtType) { return new GeoTransformation { Code = gtType }; }
    }

    /// <summary>
    /// Moves coordinates between spatial references through ProjNET. Without a transformation the
    /// datums are taken as they are (as ArcObjects' Project does); a transformation holding 1314
    /// adds the OSGB 1936 to WGS 1984 shift. Source and destination give the direction.
    /// </summary>
    internal static class Projection
    {
        private const string Bng = "PROJCS[\"OSGB 1936 / British National Grid\",GEOGCS[\"OSGB 1936\",DATUM[\"OSGB_1936\",SPHEROID[\"Airy 1830\",6377563.396,299.3249646]{0}],PRIMEM[\"Greenwich\",0],UNIT[\"degree\",0.0174532925199433]],PROJECTION[\"Transverse_Mercator\"],PARAMETER[\"latitude_of_origin\",49],PARAMETER[\"central_meridian\",-2],PARAMETER[\"scale_factor\",0.9996012717],PARAMETER[\"false_easting\",400000],PARAMETER[\"false_northing\",-100000],UNIT[\"metre\",1]]";
        private const string Shift1314 = ",TOWGS84[446.448,-125.157,542.06,0.15,0.247,0.842,-20.489]";

        private static CoordinateSystem System(int code, bool shift)
        {
            switch (code)
            {
                case 27700: return new CoordinateSystemFactory().CreateFromWkt(string.Format(Bng, shift ? Shift1314 : ""));
                case 4326: return GeographicCoordinateSystem.WGS84;
                case 3857:
                case 102100:
                case 102113: return ProjectedCoordinateSystem.WebMercator;
                // Only British National Grid, WGS 1984 and the Web Mercator codes are known;
                // ArcObjects projects between the many references its factory can create.
                default: throw new NotSupportedException("No projection to or from spatial reference " + code);
            }
        }

        private static bool Shifts(IGeoTransformation transformation)
        {
            var composite = transformation as CompositeGeoTransformationClass;
            if (composite != null) return composite.Steps.Any(Shifts);
            var single = transformation as GeoTransformation;
            return single != null && single.Code == 1314;
        }

        /// <summary>Transforms the points in place; nothing to do when either reference is unknown or both are one.</summary>
        internal static void Transform(ISpatialReference from, ISpatialReference to, IGeoTransformation transformation, IEnumerable<IPoint> points)
        {
            if (from == null || to == null || from.FactoryCode == to.FactoryCode) return;
            bool shift = Shifts(transformation);
            var math = new CoordinateTransformationFactory().CreateFromCoordinateSystems(System(from.FactoryCode, shift), System(to.FactoryCode, shift)).MathTransform;
            foreach (IPoint p in points)
            {
                var r = math.Transform(p.X, p.Y);
                p.X = r.x;
                p.Y = r.y;
            }
        }
    }

    public class Point : IPoint, IGeometry2, IClone
    {
        public double X { get; set; }

        public double Y { get; set; }

        public double Z { get; set; }

        public ISpatialReference SpatialReference { get; set; }

        public void PutCoords(double X, double Y)
        {
            this.X = X;
            this.Y = Y;
        }

        public IEnvelope Envelope
        {
            get
            {
                var envelope = new EnvelopeClass { SpatialReference = SpatialReference };
                envelope.PutCoords(X, Y, X, Y);
                return envelope;
            }
        }

        public void Project(ISpatialReference newReferenceSystem) { ProjectEx(newReferenceSystem, esriTransformDirection.esriTransformForward, null, false, 0, 0); }

        public void ProjectEx(ISpatialReference newReferenceSystem, esriTransformDirection direction, IGeoTransformation geoTransformation, bool bAngularDensify, double maxSegmentLength, double maxDeviation)
        {
            Projection.Transform(SpatialReference, newReferenceSystem, geoTransformation, new IPoint[] { this });
            SpatialReference = newReferenceSystem;
        }

        public IClone Clone() { return new PointClass { X = X, Y = Y, Z = Z, SpatialReference = SpatialReference }; }
    }

    public class PointClass : Point
    {
    }

    public class EnvelopeClass : IEnvelope, IGeometry2
    {
        /// <summary>
        /// XMin to YMax can be set only through PutCoords or CenterAt here; in ArcObjects each of
        /// them is a writable property.
        /// </summary>
        public double XMin { get; private set; }

        public double YMin { get; private set; }

        public double XMax { get; private set; }

        public double YMax { get; private set; }

        public double Width { get { return XMax - XMin; } }

        public double Height { get { return YMax - YMin; } }

        public ISpatialReference SpatialReference { get; set; }

        public IPoint LowerLeft { get { return new PointClass { X = XMin, Y = YMin, SpatialReference = SpatialReference }; } }

        public IEnvelope Envelope
        {
            get
            {
                var copy = new EnvelopeClass { SpatialReference = SpatialReference };
                copy.PutCoords(XMin, YMin, XMax, YMax);
                return copy;
            }
        }

        public void PutCoords(double XMin, double YMin, double XMax, double YMax)
        {
            this.XMin = XMin;
            this.YMin = YMin;
            this.XMax = XMax;
            this.YMax = YMax;
        }

        public void CenterAt(IPoint p)
        {
            double w = Width, h = Height;
            PutCoords(p.X - w / 2, p.Y - h / 2, p.X + w / 2, p.Y + h / 2);
        }

        public void Project(ISpatialReference newReferenceSystem) { ProjectEx(newReferenceSystem, esriTransformDirection.esriTransformForward, null, false, 0, 0); }

        /// <summary>The envelope of the projected corners and side midpoints.</summary>
        public void ProjectEx(ISpatialReference newReferenceSystem, esriTransformDirection direction, IGeoTransformation geoTransformation, bool bAngularDensify, double maxSegmentLength, double maxDeviation)
        {
            var points = new List<IPoint>();
            foreach (double fx in new[] { 0, 0.5, 1 })
                foreach (double fy in new[] { 0, 0.5, 1 })
                    points.Add(new PointClass { X = XMin + fx * Width, Y = YMin + fy * Height });
            Projection.Transform(SpatialReference, newReferenceSystem, geoTransformation, points);
            PutCoords(points.Min(p => p.X), points.Min(p => p.Y), points.Max(p => p.X), points.Max(p => p.Y));
            SpatialReference = newReferenceSystem;
        }
    }

    public class Polyline : IGeometry2, IPointCollection
    {
        internal readonly List<IPoint> Points = new List<IPoint>();

        public ISpatialReference SpatialReference { get; set; }

        /// <summary>
        /// before and after are ignored, so the point always goes at the end; ArcObjects inserts it
        /// ahead of or behind the given index when one is passed.
        /// </summary>
        public void AddPoint(IPoint inPoint, ref object before, ref object after) { Points.Add((IPoint)((IClone)inPoint).Clone()); }

        public IEnvelope Envelope
        {
            get
            {
                var envelope = new EnvelopeClass { SpatialReference = SpatialReference };
                // With no points the envelope keeps 0, 0, 0, 0 rather than being empty, unlike
                // ArcObjects, where such an envelope reports IsEmpty and NaN coordinates.
                if (Points.Count > 0)
                    envelope.PutCoords(Points.Min(p => p.X), Points.Min(p => p.Y), Points.Max(p => p.X), Points.Max(p => p.Y));
                return envelope;
            }
        }

        public void Project(ISpatialReference newReferenceSystem) { ProjectEx(newReferenceSystem, esriTransformDirection.esriTransformForward, null, false, 0, 0); }

        /// <summary>
        /// Only the stored vertices move: unlike ArcObjects, no densification is done whatever
        /// bAngularDensify, maxSegmentLength and maxDeviation say, and the direction argument is
        /// ignored.
        /// </summary>
        public void ProjectEx(ISpatialReference newReferenceSystem, esriTransformDirection direction, IGeoTransformation geoTransformation, bool bAngularDensify, double maxSegmentLength, double maxDeviation)
        {
            Projection.Transform(SpatialReference, newReferenceSystem, geoTransformation, Points);
            SpatialReference = newReferenceSystem;
        }
    }

    public class PolylineClass : Polyline
    {
    }
}
