/*
 * Marks whether a condition runs before or after its operation.
 */
namespace ZALLETIA.LocatorHub.Client
{
    public enum TypeOfCondition
    {
        BeforeRunningOperation,
        AfterRunningOperation
    }
}
