/*
 * Lists the kinds of locator operation; every operation except FetchRecord and Capabilities also
 * has a Mergeable form.
 */
namespace ZALLETIA.LocatorHub.Kernal.Diagnostics
{
    public enum TypeOfLocatorOperation
    {
        Rectify,
        Match,
        Geocode,
        FetchRecord,
        Capabilities,
        MergeableGeocode,
        MergeableRectify,
        MergeableMatch,
        ReverseGeocode,
        MergeableReverseGeocode
    }
}
