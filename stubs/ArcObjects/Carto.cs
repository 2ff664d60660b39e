// Stand-in for ArcObjects' ESRI.ArcGIS.Carto and GISClient (ArcObjects can't be had): the map,
// view and element interfaces 010 uses, and elements and layers holding their values. The map
// itself is the host's (stubs/ArcMapHost). No ArcGIS Server can be reached here: opening a
// server connection fails.
using System;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Carto
{
    /// <summary>
    /// Only two of ArcObjects' draw phases are declared here, with the same flag values that
    /// ArcObjects gives them.
    /// </summary>
    public enum esriViewDrawPhase
    {
        esriViewGeography = 2,
        esriViewGraphics = 8
    }

    public delegate void IActiveViewEvents_AfterDrawEventHandler(IDisplay Display, esriViewDrawPhase phase);

    public interface IActiveViewEvents_Event
    {
        event IActiveViewEvents_AfterDrawEventHandler AfterDraw;
    }

    public interface IActiveView
    {
        /// <summary>A copy of the visible extent; setting it moves the view.</summary>
        IEnvelope Extent { get; set; }

        IScreenDisplay ScreenDisplay { get; }

        IGraphicsContainer GraphicsContainer { get; }

        void PartialRefresh(esriViewDrawPhase phase, object data, IEnvelope envelope);

        void Refresh();
    }

    public interface IMap
    {
        ISpatialReference SpatialReference { get; set; }

        ILayer ActiveGraphicsLayer { get; set; }

        ILayer BasicGraphicsLayer { get; }

        double MapScale { get; set; }
    }

    public interface IGraphicsContainer
    {
        void AddElement(IElement Element, int zorder);

        void DeleteElement(IElement Element);

        void Reset();

        IElement Next();
    }

    public interface IElement
    {
        IGeometry Geometry { get; set; }

        void Activate(IDisplay Display);
    }

    public interface IElementProperties
    {
        string Name { get; set; }
    }

    public interface ITextElement
    {
        string Text { get; set; }

        IFormattedTextSymbol Symbol { get; set; }
    }

    public interface IMarkerElement
    {
        ISimpleMarkerSymbol Symbol { get; set; }
    }

    public class TextElement : ITextElement, IElement, IElementProperties
    {
        public string Text { get; set; }

        public IFormattedTextSymbol Symbol { get; set; }

        public IGeometry Geometry { get; set; }

        public string Name { get; set; }

        /// <summary>
        /// Does nothing in this stub; in ArcObjects, Activate readies the element to be drawn on
        /// the given display.
        /// </summary>
        public void Activate(IDisplay Display) { }
    }

    public class MarkerElement : IMarkerElement, IElement, IElementProperties
    {
        public ISimpleMarkerSymbol Symbol { get; set; }

        public IGeometry Geometry { get; set; }

        public string Name { get; set; }

        public void Activate(IDisplay Display) { }
    }

    public interface ILayer
    {
        string Name { get; set; }

        bool Visible { get; set; }
    }

    public interface IDataLayer
    {
        bool Connect(IName pOptRepairName);
    }

    public interface IMapServerGroupLayer
    {
    }

    public class MapServerLayerClass : IMapServerGroupLayer, IDataLayer, ILayer
    {
        internal IName Source;

        public string Name { get; set; }

        public bool Visible { get; set; }

        /// <summary>
        /// This stub only keeps the name and returns true, where ArcObjects connects the layer to
        /// its server.
        /// </summary>
        public bool Connect(IName pOptRepairName)
        {
            Source = pOptRepairName;
            return true;
        }
    }
}

namespace ESRI.ArcGIS.GISClient
{
    public interface IAGSServerConnectionName2
    {
    }

    public class AGSServerConnectionNameClass : IAGSServerConnectionName2
    {
    }

    public interface IAGSServerObjectName
    {
        string Name { get; }

        string Type { get; }
    }

    public interface IAGSServerObjectName2
    {
    }

    public class AGSServerObjectNameClass : IAGSServerObjectName2
    {
    }

    public interface IAGSEnumServerObjectName
    {
        IAGSServerObjectName Next();
    }

    public interface IAGSServerConnection
    {
        IAGSEnumServerObjectName ServerObjectNames { get; }
    }

    public interface IAGSServerConnectionFactory
    {
        IAGSServerConnection Open(IPropertySet pConnectionProperties, int hWnd);
    }

    public class AGSServerConnectionFactoryClass : IAGSServerConnectionFactory
    {
        public IAGSServerConnection Open(IPropertySet pConnectionProperties, int hWnd)
        {
            object url;
            ((PropertySetClass)pConnectionProperties).Properties.TryGetValue("url", out url);
            throw new NotSupportedException("No ArcGIS Server can be reached here: " + url);
        }
    }
}
