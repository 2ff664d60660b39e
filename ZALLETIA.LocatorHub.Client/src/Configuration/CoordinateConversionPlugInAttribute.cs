using System;

namespace ZALLETIA.LocatorHub.Client.Configuration
{
    /// <summary>
    /// Defines a CoordinateConversion class as a build on CoordinateConversion PlugIn.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class)]
    public class CoordinateConversionPlugInAttribute : Attribute
    {
        /// <summary>
        /// Marks a class as a coordinate conversion plug-in; it has the same shape as
        /// LocatorPlugInAttribute.
        /// </summary>
        private string _Name;
        private string _Description;
        private Type _PlugInPropertyInstanceType;


        /// <summary>
        /// Creates a Coordinate Conversion PlugIn
        /// </summary>
        /// <param name="inName">The unique locator plug in name</param>
        /// <param name="inDescription">A description of the plug in</param>
        /// <param name="inPlugInPropertyInstanceType">The class that describes the properties of a plug
        /// in instance.</param>
        public CoordinateConversionPlugInAttribute(string inName, string inDescription, Type inPlugInPropertyInstanceType)
        {
            _Name = inName;
            _Description = inDescription;
            _PlugInPropertyInstanceType = inPlugInPropertyInstanceType;
        }


        /// <summary>
        /// Gets the name of the Coordinate Conversion plugin
        /// </summary>
        public string Name
        {
            get
            {
                return _Name;
            }
        }


        /// <summary>
        /// Gets the description of the Coordinate Conversion plugin
        /// </summary>
        public string Description
        {
            get
            {
                return _Description;
            }
        }


        /// <summary>
        /// Get the a reference to the type used define this Coordinate Conversion instance.
        /// </summary>
        /// <remarks>
        /// The type must expose the <see cref="LocatorProperties"/> class.
        /// </remarks>
        public Type PlugInPropertyInstanceType
        {
            get
            {
                return _PlugInPropertyInstanceType;
            }
        }

    }
}
