using System;

namespace ZALLETIA.LocatorHub.Kernal.Configuration
{
    /// <summary>
    /// Attribute to Label A Configuration Property is a Database Connection String
    /// </summary>
    [AttributeUsage(AttributeTargets.Property, AllowMultiple = false)]
    public class DatabaseConnectionStringAttribute : Attribute
    {
        /// <summary>
        /// Attribute to Label A Configuration Property is a Database Connection String
        /// </summary>
        public DatabaseConnectionStringAttribute()
        {
        }
    }
}
