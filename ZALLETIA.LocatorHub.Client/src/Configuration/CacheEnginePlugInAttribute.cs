using System;

namespace ZALLETIA.LocatorHub.Client.Configuration
{
    /// <summary>
    /// Defines a CacheEngine class as a build on CacheEngine PlugIn.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class)]
    public class CacheEnginePlugInAttribute : Attribute
    {
        /// <summary>
        /// Marks a class as a cache engine plug-in; it has the same shape as the other plug-in
        /// attributes.
        /// </summary>
        private string _Name;
        private string _Description;
        private Type   _PlugInPropertyInstanceType;


        /// <summary>
        /// Creates a CacheEngine PlugIn
        /// </summary>
        /// <param name="inName">The unique locator plug in name</param>
        /// <param name="inDescription">A description of the plug in</param>
        /// <param name="inPlugInPropertyInstanceType">The class that describes the properties of a plug
        /// in instance.</param>
        public CacheEnginePlugInAttribute(string inName, string inDescription, Type inPlugInPropertyInstanceType)
        {
            _Name = inName;
            _Description = inDescription;
            _PlugInPropertyInstanceType = inPlugInPropertyInstanceType;
        }


        /// <summary>
        /// Gets the name of the CacheEngine plugin
        /// </summary>
        public string Name
        {
            get
            {
                return _Name;
            }
        }


        /// <summary>
        /// Gets the description of the CacheEngine plugin
        /// </summary>
        public string Description
        {
            get
            {
                return _Description;
            }
        }


        /// <summary>
        /// Get the a reference to the type used define this CacheEngine instance.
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
