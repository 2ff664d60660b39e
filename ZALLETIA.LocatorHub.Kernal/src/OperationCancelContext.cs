using ZALLETIA.LocatorHub.Client;
using ZALLETIA.LocatorHub.DataManipulation;
using System.Data.OleDb;

namespace ZALLETIA.LocatorHub.Kernal
{
    /// <summary>
    /// Provides a shared cancellation context for operations which may take a long time and be
    /// cancelled.
    /// </summary>
    public class OperationCancelContext
    {
        /// <summary>
        /// Volatile so a cancel set on one thread is seen by a worker thread polling
        /// HasBeenCancelled without a lock.
        /// </summary>
        private volatile bool _CancelOperation;

        /// <summary>
        /// Indicates if the operation has been cancelled and to stop
        /// </summary>
        public bool HasBeenCancelled
        {
            get
            {
                return _CancelOperation;
            }
        }

        /// <summary>
        /// Marks the operation as cancelled. This should stop the operation gracefully.
        /// </summary>
        public void CancelOperation()
        {
            _CancelOperation = true;
        }

        /// <summary>
        /// Marks the operation as not cancelled, so that the context can be used again.
        /// </summary>
        public void Reset()
        {
            // Cancelling is one-way until Reset; a shared context stays cancelled for every later
            // operation until this is called.
            _CancelOperation = false;
        }
    }
}
