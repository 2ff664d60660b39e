using System;

namespace ZALLETIA.LocatorHub.Framework.Text
{
    /// <summary>
    /// Enum for data enrichment entry types.
    /// </summary>
    public enum DataEnrichmentType
    {
        /// <summary>
        /// Unknown is the default value (0) for an uninitialised field.
        /// </summary>
        Unknown,
        PrefixRemoval,
        SuffixRemoval,
        Substitution
    }
}
