// Stand-in for ArcObjects' ESRI.ArcGIS.Framework, SystemUI, ArcMapUI and esriSystem interfaces and
// classes that 010 uses (ArcObjects can't be had). The application, its document and command bars
// are the host's (stubs/ArcMapHost); the classes here hold their values.
using System.Collections.Generic;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.SystemUI;

namespace ESRI.ArcGIS.Framework
{
    /// <summary>The running ArcMap: the add-in's hook.</summary>
    public interface IApplication
    {
        IDocument Document { get; }

        /// <summary>The extension with this ID, created if it was not yet.</summary>
        object FindExtensionByCLSID(UID extensionCLSID);
    }

    public interface IDocument
    {
        ICommandBars CommandBars { get; }
    }

    public interface ICommandBars
    {
        /// <summary>The toolbar item of the command with this ID, or null.</summary>
        ICommandItem Find(object identifier, bool noRecurse, bool noCreate);
    }

    public interface ICommandItem
    {
        esriCommandStyles Style { get; set; }
    }
}

namespace ESRI.ArcGIS.SystemUI
{
    public enum esriCommandStyles
    {
        esriCommandStyleIconAndText = 3
    }
}

namespace ESRI.ArcGIS.ArcMapUI
{
    public interface IMxDocument
    {
        IActiveView ActiveView { get; }

        IMap FocusMap { get; }

        void AddLayer(ILayer layer);
    }
}

namespace ESRI.ArcGIS.esriSystem
{
    public interface UID
    {
        object Value { get; set; }
    }

    public class UIDClass : UID
    {
        public object Value { get; set; }
    }

    public interface IClone
    {
        IClone Clone();
    }

    public interface IName
    {
    }

    public interface IPropertySet
    {
        void SetProperty(string name, object value);
    }

    public class PropertySetClass : IPropertySet
    {
        internal readonly Dictionary<string, object> Properties = new Dictionary<string, object>();

        public void SetProperty(string name, object value) { Properties[name] = value; }
    }
}
