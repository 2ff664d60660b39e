using System;
using System.Security.Policy;

namespace ZALLETIA.LocatorHub.Client.Configuration
{
    /// <summary>
    /// Defines a Locator class as a build on Locator PlugIn.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class)]
    public class LocatorPlugInAttribute : Attribute
    {
        /// <summary>
        /// Marks a class as a lookup plug-in and names the class that holds its settings.
        /// </summary>
        private string _Name;
        private string _Description;
        private Type _PlugInPropertyInstanceType;


        /// <summary>
        /// Creates a Locator PlugIn
        /// </summary>
        /// <param name="inName">The unique locator plug in name</param>
        /// <param name="inDescription">A description of the plug in</param>
        /// <param name="inPlugInPropertyInstanceType">The class that describes the properties of a plug
        /// in instance.</param>
        public LocatorPlugInAttribute(string inName, string inDescription, Type inPlugInPropertyInstanceType)
        {
            _Name = inName;
            _Description = inDescription;
            _PlugInPropertyInstanceType = inPlugInPropertyInstanceType;
        }


        /// <summary>
        /// Gets the name of the locator plugin
        /// </summary>
        public string Name
        {
            get
            {
                return _Name;
            }
        }


        /// <summary>
        /// Gets the description of the locator plugin
        /// </summary>
        public string Description
        {
            get
            {
                return _Description;
            }
        }


        /// <summary>
        /// Get the a reference to the type used define this locator instance.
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
