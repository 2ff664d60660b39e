using System.Xml.Serialization;
using System.Security.Cryptography;
using ZALLETIA.LocatorHub.Client;

namespace ZALLETIA.LocatorHub.Client
{
    /// <summary>
    /// Interface IMergeableLocator2 extends the functionality of interface IMergeableLocator.
    /// </summary>
    public interface IMergeableLocator2 : IMergeableLocator
    {
        /// <summary>
        /// Gets or sets the ReverseGeocode MergeParameters for a merged locator.
        /// </summary>
        MergeParameters MergeParameters { get; set; }

        /// <summary>
        /// Gets the ReverseGeocode duplicate detection tolerance.
        /// </summary>
        double ReverseGeocodeDuplicateDetectionTolerance { get; }


        /// <summary>
        /// Gets whether ReverseGeocode merge is supported.
        /// </summary>
        bool ReverseGeocodeMergeSupported { get; }
    }
}
