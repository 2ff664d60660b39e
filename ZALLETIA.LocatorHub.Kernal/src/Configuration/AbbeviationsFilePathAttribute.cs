using System;

namespace ZALLETIA.LocatorHub.Kernal.Configuration
{
    /// <summary>
    /// ONLY USED WITHIN THE SOLUTION - FOR CONFIGURATION
    /// Attribute to Label A Configuration Property is an Abbeviation File Path.
    /// </summary>
    /// <remarks>
    /// This Attribute is for target logic configration use only. This should not be used within a match
    /// merge or combining data method logic.
    /// </remarks>
    [AttributeUsage(AttributeTargets.Property, AllowMultiple = false)]
    public class AbbeviationsFilePathAttribute : Attribute
    {
        /// <summary>
        /// Attribute to Label A Configuration Property is an Abbeviation File Path.
        /// </summary>
        public AbbeviationsFilePathAttribute()
        {
        }
    }
}
