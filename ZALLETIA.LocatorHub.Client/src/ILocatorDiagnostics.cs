/*
 * Lets a locator report text describing its last operation.
 */
namespace ZALLETIA.LocatorHub.Client
{
    public interface ILocatorDiagnostics
    {
        string LastOperationDiagnostics();
    }
}
