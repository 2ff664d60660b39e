/*
 * Finds and creates a spatial theme publisher at runtime. It looks for a connector library in the
 * folder of a given assembly, loads it by reflection, and constructs a named subclass with a
 * connection settings string. The abstract base gives do-nothing defaults for writing, deleting,
 * indexing, creating and dropping themes, so a subclass overrides only what its backend supports.
 * SpatialTableColumnDefinition carries the per-column schema passed to CreateTheme. Callers must
 * handle a null provider, which comes back when neither library is present.
 */
namespace ZALLETIA.LocatorHub.Kernal.SpatialTheme
{
    using System;
    using System.IO;
    using System.Reflection;

    public abstract class ThemePublishProvider : IDisposable
    {
        /// <summary>
        /// Returns true if either connector library sits beside the given assembly's file. The
        /// check is by file existence only, so a file that is present but cannot be loaded still
        /// counts.
        /// </summary>
        public static bool SupportsSpatialPublication(Assembly inLocatorAssembly)
        {
            if (File.Exists(Path.Combine(Path.GetDirectoryName(inLocatorAssembly.Location), @"ZALLETIA.LocatorHub.Kernal.SpatialTheme.ArcGIS10.dll")))
            {
                return true;
            }
            else if (File.Exists(Path.Combine(Path.GetDirectoryName(inLocatorAssembly.Location), @"ZALLETIA.LocatorHub.Kernal.SpatialTheme.Arc.dll")))
            {
                return true;
            }

            return false;
        }

        public static ThemePublishProvider OpenThemePublishProvider(Assembly inLocatorAssembly, string inConnectionSettings)
        {
            ThemePublishProvider provider = null;

            // When both libraries exist, the ArcGIS10 one is checked first and wins, and the Arc
            // one is used only as a fallback.
            if (SupportsSpatialPublication(inLocatorAssembly))
            {
                if (File.Exists(Path.Combine(Path.GetDirectoryName(inLocatorAssembly.Location), @"ZALLETIA.LocatorHub.Kernal.SpatialTheme.ArcGIS10.dll")))
                {
                    Assembly connectorAssembly = System.Reflection.Assembly.LoadFrom(Path.Combine(Path.GetDirectoryName(inLocatorAssembly.Location), @"ZALLETIA.LocatorHub.Kernal.SpatialTheme.ArcGIS10.dll"));
                    
                    
                    // GetType with throwOnError and ignoreCase both true throws when the type is
                    // missing instead of returning null, so a mismatched library shows up as an
                    // exception here rather than as a null provider.
                    System.Type connectorClass = connectorAssembly.GetType("ZALLETIA.LocatorHub.Kernal.SpatialTheme.ArcGIS10.ArcSde10Provider", true, true);
                    // The chosen type must have a constructor taking a single string, and the cast
                    // throws InvalidCastException if the type does not derive from
                    // ThemePublishProvider.
                    provider = (ThemePublishProvider)Activator.CreateInstance(connectorClass, new object[] { inConnectionSettings });
                }
                else if (File.Exists(Path.Combine(Path.GetDirectoryName(inLocatorAssembly.Location), @"ZALLETIA.LocatorHub.Kernal.SpatialTheme.Arc.dll")))
                {
                    Assembly connectorAssembly = System.Reflection.Assembly.LoadFrom(Path.Combine(Path.GetDirectoryName(inLocatorAssembly.Location), @"ZALLETIA.LocatorHub.Kernal.SpatialTheme.Arc.dll"));
                    
                    
                    System.Type connectorClass = connectorAssembly.GetType("ZALLETIA.LocatorHub.Kernal.SpatialTheme.Arc.ArcSdeProvider", true, true);
                    provider = (ThemePublishProvider)Activator.CreateInstance(connectorClass, new object[] { inConnectionSettings });
                }
            }

            // Still null when SupportsSpatialPublication returned false, because neither branch
            // above ran.
            return provider;
        }

        private string _ConnectionSettings = "";

        public ThemePublishProvider(string inConnectionSettings)
        {
            _ConnectionSettings = inConnectionSettings;
        }

        /// <summary>
        /// Read-only to subclasses; the value is set once in the constructor and never changed in
        /// this class.
        /// </summary>
        protected string ConnectionSettings
        {
            get
            {
                return _ConnectionSettings;
            }
        }

        /// <summary>
        /// This and the other virtual operations below do nothing in the base class, and
        /// ThemeExists reports false, so a provider that overrides none of them accepts every call
        /// and writes nothing.
        /// </summary>
        public virtual void WriteSpatialFeature(string inThemeName, object[] values, string[] inColumnNames, string inSpatialColumnName, int inSpatialReference)
        {
            return;
        }

        /// <summary>
        /// Overload that takes an array of value arrays rather than a single one; it is likewise a
        /// no-op unless overridden.
        /// </summary>
        public virtual void WriteSpatialFeature(string inThemeName, object[][] values, string[] inColumnNames, string inSpatialColumnName, int inSpatialReference)
        {
            return;
        }

        public virtual void DeleteSpatialFeatures(string inThemeName, string inWhereClause, object[] parameters)
        {
            return;
        }

        public virtual void CreateIndexOnTheme(string inTableName, string inIndexName, string[] cols, bool isUnique)
        {
            return;
        }

        public virtual void DropTheme(string inThemeName)
        {
            return;
        }

        public virtual void CreateTheme(string inThemeName, SpatialTableColumnDefinition[] inColumnDefinitions, int inSpatialReference, double inSpatialIndexGridSize)
        {
            return;
        }

        public virtual bool ThemeExists(string inTableName)
        {
            return false;
        }

        private bool disposed = false;

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Only sets the flag, so repeated Dispose calls are harmless; nothing is released here,
        /// and being private it cannot be overridden by subclasses.
        /// </summary>
        private void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                this.disposed = true;
            }
        }
    }

    /// <summary>
    /// Mutable holder for one column's schema. Values are stored exactly as given without any
    /// checks, so the meaning of length, precision and scale is left to whichever provider consumes
    /// them.
    /// </summary>
    public class SpatialTableColumnDefinition
    {
        private bool _IsNullable;
        private string _ColumnName;
        private SpatialColumnDataType _DataType;
        private int _ColumnLength;
        private int _Precision;
        private int _Scale;

        public SpatialTableColumnDefinition(bool isNullable, string columnName, SpatialColumnDataType columnDatatype, int columnLength, int columnPrecision, int columnScale)
        {
            _IsNullable = isNullable;
            _Precision = columnPrecision;
            _Scale = columnScale;
            _ColumnLength = columnLength;
            _ColumnName = columnName;
            _DataType = columnDatatype;
        }

        public bool IsNullable
        {
            get { return _IsNullable; }
            set { _IsNullable = value; }
        }

        public string ColumnName
        {
            get { return _ColumnName; }
            set { _ColumnName = value; }
        }

        public SpatialColumnDataType ColumnDataType
        {
            get { return _DataType; }
            set { _DataType = value; }
        }

        public int ColumnLength
        {
            get { return _ColumnLength; }
            set { _ColumnLength = value; }
        }

        public int Precision
        {
            get { return _Precision; }
            set { _Precision = value; }
        }

        public int Scale
        {
            get { return _Scale; }
            set { _Scale = value; }
        }
    }
}
