namespace ZALLETIA.LocatorHub.Client.Configuration
{
    #region Locator Configuration
    /// <summary>
    /// Define the connection types available for connecting to a locator.
    /// </summary>
    public enum TypeOfLocatorConnection
    {
        DirectConnect,
        WebServiceConnect

    }
    /// <summary>
    /// Define the types of access available to the locator
    /// </summary>
    public enum TypeOfLocatorAccess
    {
        Group,
        User
    }
    /// <summary>
    /// Define the types of authentication supported by the locator
    /// </summary>
    public enum TypeOfLocatorAuthentication
    {
        None,
        Token,
        Windows
    }
    #endregion


    #region Client API Operation Enumerations
    public enum ChoiceOfCacheProvider
    {
        DefaultForWebApp,
        DefaultForDesktopApp,
        /// <summary>
        /// Pinned to 3, so no member has the value 2; DefaultForWebApp is 0 and
        /// DefaultForDesktopApp is 1.
        /// </summary>
        PlugInProvider = 3
    }
    public enum AuthenticationMode
    {
        None,
        Token,
        Windows,
        /// <summary>
        /// CurrentWindows is the only mode that TypeOfLocatorAuthentication lacks.
        /// </summary>
        CurrentWindows
    }
    #endregion
}
