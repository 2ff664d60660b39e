// Part of the ArcMap stand-in host: the application (the add-in's hook), its document, the focus
// map that keeps its spatial reference, extent, scale and graphics, the screen display that
// flashes shapes, and the map view that draws them.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using System.Windows.Forms;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.SystemUI;

namespace ArcMapHost
{
    /// <summary>The one application of the process, as ArcMap is; it serves the newest host window.</summary>
    public sealed class ArcMapApplication : IApplication
    {
        public static readonly ArcMapApplication Instance = new ArcMapApplication();

        public HostForm Host { get; internal set; }

        public IDocument Document { get { return Host == null ? null : Host.Document; } }

        public object FindExtensionByCLSID(UID extensionCLSID)
        {
            return Host == null ? null : Host.FindExtension(extensionCLSID.Value as string);
        }
    }

    public class MxDocument : IDocument, IMxDocument
    {
        private readonly HostForm _host;

        public readonly Map Map;

        internal MxDocument(HostForm host, Map map)
        {
            _host = host;
            Map = map;
        }

        public ICommandBars CommandBars { get { return _host; } }

        public IActiveView ActiveView { get { return Map; } }

        public IMap FocusMap { get { return Map; } }

        public void AddLayer(ILayer layer)
        {
            Map.Layers.Add(layer);
            Map.Refresh();
        }
    }

    /// <summary>A command's toolbar item; the icon-and-text style shows its caption.</summary>
    public class CommandItem : ICommandItem
    {
        private readonly ToolStripItem _item;
        private readonly ToolStripLabel _caption;

        internal CommandItem(ToolStripItem item, ToolStripLabel caption)
        {
            _item = item;
            _caption = caption;
        }

        public esriCommandStyles Style
        {
            get
            {
                bool both = _caption != null ? _caption.Available : _item.DisplayStyle == ToolStripItemDisplayStyle.ImageAndText;
                return both ? esriCommandStyles.esriCommandStyleIconAndText : 0;
            }
            set
            {
                bool both = value == esriCommandStyles.esriCommandStyleIconAndText;
                if (_caption != null) _caption.Visible = both; // Mono lays out on Visible, not on Available
                else _item.DisplayStyle = both ? ToolStripItemDisplayStyle.ImageAndText : _item.Image != null ? ToolStripItemDisplayStyle.Image : ToolStripItemDisplayStyle.Text;
            }
        }
    }

    public class GraphicsLayer : ILayer
    {
        public string Name { get; set; }

        public bool Visible { get; set; }
    }

    /// <summary>
    /// The focus map and its data view. Its extent always fills the view's shape; the scale follows
    /// from the extent's width and the view's width at 96 dots an inch.
    /// </summary>
    public class Map : IMap, IActiveView, IGraphicsContainer, IActiveViewEvents_Event
    {
        internal const double Dpi = 96;
        private IEnvelope _extent = new EnvelopeClass();
        private int _next;

        public readonly List<IElement> Elements = new List<IElement>();
        public readonly List<ILayer> Layers = new List<ILayer>();
        public readonly HashSet<esriViewDrawPhase> Invalid = new HashSet<esriViewDrawPhase>();
        public readonly ScreenDisplay Display;
        public Size PixelSize = new Size(800, 600);
        public Control View;

        public event IActiveViewEvents_AfterDrawEventHandler AfterDraw;

        public Map(int factoryCode)
        {
            var factory = new SpatialReferenceEnvironmentClass();
            SpatialReference = factory.CreateSpatialReference(factoryCode);
            BasicGraphicsLayer = ActiveGraphicsLayer = new GraphicsLayer { Name = "<Default>", Visible = true };
            Display = new ScreenDisplay(this);
            // Opens on Great Britain: the National Grid's bounds in the map's spatial reference.
            IEnvelope gb = new EnvelopeClass { SpatialReference = factory.CreateSpatialReference(27700) };
            gb.PutCoords(0, 0, 700000, 1300000);
            gb.Project(SpatialReference);
            Extent = gb;
        }

        public ISpatialReference SpatialReference { get; set; }

        public ILayer ActiveGraphicsLayer { get; set; }

        public ILayer BasicGraphicsLayer { get; private set; }

        public IScreenDisplay ScreenDisplay { get { return Display; } }

        public IGraphicsContainer GraphicsContainer { get { return this; } }

        private double MetresPerUnit { get { return SpatialReference.FactoryCode == 4326 ? 2 * Math.PI * 6378137 / 360 : 1; } }

        private double ViewWidthMetres { get { return PixelSize.Width / Dpi * 0.0254; } }

        public IEnvelope Extent
        {
            get { return _extent.Envelope; }
            set
            {
                double w = value.Width, h = value.Height, aspect = (double)PixelSize.Height / PixelSize.Width;
                if (w <= 0 && h <= 0)
                {
                    w = _extent.Width;
                    h = _extent.Height;
                }
                if (h < w * aspect) h = w * aspect;
                else w = h / aspect;
                double x = (value.XMin + value.XMax) / 2, y = (value.YMin + value.YMax) / 2;
                IEnvelope extent = new EnvelopeClass { SpatialReference = SpatialReference };
                extent.PutCoords(x - w / 2, y - h / 2, x + w / 2, y + h / 2);
                _extent = extent;
            }
        }

        /// <summary>Setting the scale keeps the centre.</summary>
        public double MapScale
        {
            get { return _extent.Width * MetresPerUnit / ViewWidthMetres; }
            set
            {
                double w = value * ViewWidthMetres / MetresPerUnit;
                IEnvelope extent = _extent.Envelope;
                extent.PutCoords(extent.XMin, extent.YMin, extent.XMin + w, extent.YMin + w * PixelSize.Height / PixelSize.Width);
                extent.CenterAt(new PointClass { X = (_extent.XMin + _extent.XMax) / 2, Y = (_extent.YMin + _extent.YMax) / 2 });
                Extent = extent;
            }
        }

        /// <summary>The view changed size: the scale and centre stay.</summary>
        internal void Resize(Size size)
        {
            double scale = MapScale;
            PixelSize = size;
            MapScale = scale;
        }

        /// <summary>
        /// Invalidates the view for one drawing phase (which wipes flashed shapes), as ArcMap does:
        /// the view draws it, and raises AfterDraw for it, when it next paints.
        /// </summary>
        public void PartialRefresh(esriViewDrawPhase phase, object data, IEnvelope envelope)
        {
            Display.Shown.Clear();
            Invalid.Add(phase);
            if (View != null) View.Invalidate();
        }

        /// <summary>Invalidates the geography (the layers, which draw nothing here) and the graphics.</summary>
        public void Refresh()
        {
            Invalid.Add(esriViewDrawPhase.esriViewGeography);
            PartialRefresh(esriViewDrawPhase.esriViewGraphics, null, null);
        }

        /// <summary>Raises AfterDraw for a phase the view has drawn, if it was invalidated.</summary>
        internal void Drawn(esriViewDrawPhase phase)
        {
            if (Invalid.Remove(phase) && AfterDraw != null) AfterDraw(Display, phase);
        }

        /// <summary>zorder is the place in the container: 0 is the front, drawn on top and first for Next.</summary>
        public void AddElement(IElement Element, int zorder) { Elements.Insert(Math.Max(0, Math.Min(zorder, Elements.Count)), Element); }

        public void DeleteElement(IElement Element)
        {
            int index = Elements.IndexOf(Element);
            if (index < 0) return;
            Elements.RemoveAt(index);
            if (index < _next) _next--;
        }

        public void Reset() { _next = 0; }

        public IElement Next() { return _next < Elements.Count ? Elements[_next++] : null; }
    }

    /// <summary>
    /// Draws shapes straight onto the view. Drawn again with the NotXOrPen raster operation a
    /// shape goes, so drawing twice flashes it. Flashed keeps every shape shown, in order.
    /// </summary>
    public class ScreenDisplay : IScreenDisplay
    {
        private readonly Map _map;
        private ISymbol _symbol;

        public readonly List<KeyValuePair<IGeometry, ISymbol>> Shown = new List<KeyValuePair<IGeometry, ISymbol>>();
        public readonly List<IGeometry> Flashed = new List<IGeometry>();

        internal ScreenDisplay(Map map) { _map = map; }

        public int hDC { get { return 0; } }

        public void StartDrawing(int hDC, short cacheID) { }

        public void FinishDrawing() { }

        public void SetSymbol(ISymbol sym) { _symbol = sym; }

        public void DrawPoint(IGeometry Point) { Draw(Point); }

        public void DrawPolyline(IGeometry Polyline) { Draw(Polyline); }

        private void Draw(IGeometry shape)
        {
            int index = Shown.FindIndex(s => s.Key == shape);
            if (index >= 0 && _symbol != null && _symbol.ROP2 == esriRasterOpCode.esriROPNotXOrPen)
            {
                Shown.RemoveAt(index);
            }
            else
            {
                Shown.Add(new KeyValuePair<IGeometry, ISymbol>(shape, _symbol));
                Flashed.Add(shape);
            }
            if (_map.View != null) _map.View.Refresh();
        }
    }

    /// <summary>The data view: draws the focus map's graphics and the display's flashed shapes.</summary>
    public class MapView : Control
    {
        public readonly Map Map;

        public MapView(Map map)
        {
            Map = map;
            map.View = this;
            DoubleBuffered = true;
            BackColor = Color.White;
        }

        protected override void OnResize(EventArgs e)
        {
            base.OnResize(e);
            if (ClientSize.Width <= 0 || ClientSize.Height <= 0) return;
            Map.Resize(ClientSize);
            Map.Refresh();
        }

        /// <summary>The wheel zooms in or out by two about the centre.</summary>
        protected override void OnMouseWheel(MouseEventArgs e)
        {
            Map.MapScale *= e.Delta > 0 ? 0.5 : 2;
            Map.Refresh();
        }

        private PointF ToScreen(IPoint p)
        {
            IEnvelope e = Map.Extent;
            return new PointF((float)((p.X - e.XMin) / e.Width * ClientSize.Width), (float)((e.YMax - p.Y) / e.Height * ClientSize.Height));
        }

        private static Color ToColor(IRgbColor c) { return c == null ? Color.Black : Color.FromArgb(c.Red, c.Green, c.Blue); }

        private void DrawMarker(Graphics g, IPoint point, ISimpleMarkerSymbol symbol)
        {
            PointF p = ToScreen(point);
            float r = (float)(symbol == null ? 5 : symbol.Size * Map.Dpi / 72 / 2);
            using (var brush = new SolidBrush(ToColor(symbol == null ? null : symbol.Color)))
            {
                if (symbol != null && symbol.Style == esriSimpleMarkerStyle.esriSMSDiamond)
                    g.FillPolygon(brush, new[] { new PointF(p.X, p.Y - r), new PointF(p.X + r, p.Y), new PointF(p.X, p.Y + r), new PointF(p.X - r, p.Y) });
                else
                    g.FillEllipse(brush, p.X - r, p.Y - r, 2 * r, 2 * r);
            }
        }

        /// <summary>Text from its lower-left point; a callout background boxes it with a leader to its anchor.</summary>
        private void DrawText(Graphics g, ITextElement text, IPoint point)
        {
            PointF p = ToScreen(point);
            SizeF size = g.MeasureString(text.Text ?? "", Font);
            var box = new RectangleF(p.X, p.Y - size.Height - 8, size.Width + 8, size.Height + 8);
            var callout = text.Symbol == null ? null : text.Symbol.Background as ICallout;
            if (callout != null)
            {
                if (callout.AnchorPoint != null) g.DrawLine(Pens.Black, new PointF(box.Left + 8, box.Bottom), ToScreen(callout.AnchorPoint));
                using (var path = new GraphicsPath())
                {
                    path.AddArc(box.Left, box.Top, 8, 8, 180, 90);
                    path.AddArc(box.Right - 8, box.Top, 8, 8, 270, 90);
                    path.AddArc(box.Right - 8, box.Bottom - 8, 8, 8, 0, 90);
                    path.AddArc(box.Left, box.Bottom - 8, 8, 8, 90, 90);
                    path.CloseFigure();
                    g.FillPath(Brushes.White, path);
                    g.DrawPath(Pens.Black, path);
                }
            }
            g.DrawString(text.Text ?? "", Font, Brushes.Black, box.Left + 4, box.Top + 4);
        }

        /// <summary>Phase by phase as ArcMap draws: AfterDraw follows the geography, then the graphics.</summary>
        protected override void OnPaint(PaintEventArgs e)
        {
            Map.Drawn(esriViewDrawPhase.esriViewGeography);
            Graphics g = e.Graphics;
            g.Clear(BackColor);
            g.SmoothingMode = SmoothingMode.AntiAlias;
            foreach (IElement element in Map.Elements.AsEnumerable().Reverse())
            {
                var point = element.Geometry as IPoint;
                if (point == null) continue;
                if (element is IMarkerElement) DrawMarker(g, point, ((IMarkerElement)element).Symbol);
                else if (element is ITextElement) DrawText(g, (ITextElement)element, point);
            }
            foreach (var shown in Map.Display.Shown)
            {
                var line = shown.Key as Polyline;
                if (shown.Key is IPoint) DrawMarker(g, (IPoint)shown.Key, shown.Value as ISimpleMarkerSymbol);
                else if (line != null && line.Points.Count > 1)
                {
                    var symbol = shown.Value as SimpleLineSymbol;
                    using (var pen = new Pen(ToColor(symbol == null ? null : symbol.Color), (float)(symbol == null ? 1 : symbol.Width)))
                    {
                        if (symbol != null && symbol.Style == esriSimpleLineStyle.esriSLSDash) pen.DashStyle = DashStyle.Dash;
                        g.DrawLines(pen, line.Points.Select(ToScreen).ToArray());
                    }
                }
            }
            foreach (esriViewDrawPhase phase in Map.Invalid.ToArray()) Map.Drawn(phase);
        }
    }
}
