namespace ZALLETIA.LocatorHub.Client
{
    /// <summary>
    /// A single process-wide switch. Volatile makes a change from one thread visible to every other
    /// thread.
    /// </summary>
    public static class DiagnosticEnvironment
    {
        static volatile bool _CaptureDiagnosticData = false;

        public static bool CaptureDiagnosticData
        {
            get { return _CaptureDiagnosticData; }
            set { _CaptureDiagnosticData = value; }
        }

        /// <summary>
        /// This method should now be used in preference to <see cref="Locator.LastRunDiagnosticLog()"/>
        /// will return an empty string if the diagnostic environment has not been started.
        /// </summary>
        /// <param name="inLocator"></param>
        /// <returns></returns>
        public static string RetrieveLastRunDiagnosticData(Locator inLocator)
        {
            // While capture is off the locator is never consulted, so even a null locator returns
            // an empty string. While it is on, a null locator throws.
            if (_CaptureDiagnosticData)
                return inLocator.LastRunDiagnosticLog();
            else
                return "";
        }

    }
}
