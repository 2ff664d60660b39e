/*
 * Declares a locator's merged operations: Geocode, Rectify and Match variants that return a
 * MergeableResult and, unlike their ILocator counterparts, take no return coordinate system. It
 * also lists the presentation styles supported for a given target string.
 */
using System.Collections.Generic;
using System.Xml.Serialization;
using System.Security.Cryptography;
using ZALLETIA.LocatorHub.Client;

namespace ZALLETIA.LocatorHub.Client
{
    /// <summary>
    /// Defines the interface required to implement a locator with a Merged capability
    /// </summary>
    public interface IMergeableLocator
    {
        List<string>  SupportedPresentationStyles(string inTarget);
        MergeableResult MergeableGeocode(string inMatchTerm, string inQuery, bool inUseFuzzySearch);
        MergeableResult MergeableRectify(string inMatchTerm, string inQuery, bool inUseFuzzySearch);
        MergeableResult MergeableMatch(string inMatchTerm, string inQuery, bool inUseFuzzySearch, string inPickedItem, string inCacheID, string inPresentationStyle);
    }
}
