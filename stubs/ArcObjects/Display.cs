// Stand-in for ArcObjects' ESRI.ArcGIS.Display (ArcObjects can't be had): the symbols, colours and
// callout 010 uses, holding their values, and the display interface the host draws through.
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Display
{
    public enum esriScreenCache
    {
        esriNoScreenCache = -1
    }

    /// <summary>Raster operation of a symbol; NotXOrPen makes a second drawing erase the first.</summary>
    public enum esriRasterOpCode
    {
        esriROPNotXOrPen = 10
    }

    public enum esriSimpleMarkerStyle
    {
        esriSMSCircle = 0,
        esriSMSDiamond = 4
    }

    public enum esriSimpleLineStyle
    {
        esriSLSDash = 1
    }

    public enum esriBalloonCalloutStyle
    {
        esriBCSRoundedRectangle = 1
    }

    public interface IDisplay
    {
        int hDC { get; }

        void StartDrawing(int hDC, short cacheID);

        void SetSymbol(ISymbol sym);

        void DrawPoint(IGeometry Point);

        void DrawPolyline(IGeometry Polyline);

        void FinishDrawing();
    }

    public interface IScreenDisplay : IDisplay
    {
    }

    public interface ISymbol
    {
        esriRasterOpCode ROP2 { get; set; }
    }

    public interface IRgbColor
    {
        int Red { get; set; }

        int Green { get; set; }

        int Blue { get; set; }
    }

    public class RgbColor : IRgbColor
    {
        public int Red { get; set; }

        public int Green { get; set; }

        public int Blue { get; set; }
    }

    public interface ISimpleMarkerSymbol
    {
        double Size { get; set; }

        esriSimpleMarkerStyle Style { get; set; }

        IRgbColor Color { get; set; }
    }

    public class SimpleMarkerSymbol : ISimpleMarkerSymbol, ISymbol
    {
        public double Size { get; set; }

        public esriSimpleMarkerStyle Style { get; set; }

        /// <summary>
        /// Color is an IRgbColor here; in ArcObjects it is an IColor, which also takes colours of
        /// other models.
        /// </summary>
        public IRgbColor Color { get; set; }

        public esriRasterOpCode ROP2 { get; set; }
    }

    public class SimpleLineSymbol : ISymbol
    {
        public IRgbColor Color { get; set; }

        public esriSimpleLineStyle Style { get; set; }

        public double Width { get; set; }

        public esriRasterOpCode ROP2 { get; set; }
    }

    public interface ITextBackground
    {
    }

    public interface ICallout : ITextBackground
    {
        IPoint AnchorPoint { get; set; }

        double LeaderTolerance { get; set; }
    }

    public interface IBalloonCallout : ICallout
    {
        esriBalloonCalloutStyle Style { get; set; }
    }

    public class BalloonCallout : IBalloonCallout
    {
        public IPoint AnchorPoint { get; set; }

        public double LeaderTolerance { get; set; }

        public esriBalloonCalloutStyle Style { get; set; }
    }

    public interface IFormattedTextSymbol
    {
        ITextBackground Background { get; set; }
    }

    public class TextSymbol : IFormattedTextSymbol
    {
        public ITextBackground Background { get; set; }
    }
}
