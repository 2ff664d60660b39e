namespace ZALLETIA.LocatorHub.Client
{
    /// <summary>
    /// Defines the interface requried to support cancellation of an operation
    /// </summary>
    public interface ISupportOperationCancel
    {
        /// <summary>
        /// Every result code enum here includes OperationCancelled, value 204.
        /// </summary>
        void CancelCurrentOperation();
    }
}
