namespace ZALLETIA.LocatorHub.Framework.Connectivity
{
    /// <summary>
    /// Provides supporting methods for connection types.  
    /// </summary>
    public static class ConnectionTypeHelper
    {
        /// <summary>
        /// Gets the type of the connection from a connection string.
        /// </summary>
        /// <param name="connectionString">The connection string.</param>
        public static ConnectionType GetConnectionType(string connectionString)
        {
            // Null, empty and unrecognised prefixes all return Unknown; callers must handle it
            // rather than expect an exception.
            ConnectionType connectionType = ConnectionType.Unknown;
            if (string.IsNullOrEmpty(connectionString) == false)
            {
                // Prefixes are matched case-sensitively and with the current culture, so
                // "sqlserver:" or a prefix after leading spaces falls through to Unknown.
                if (connectionString.StartsWith("SQLLITE:"))
                {
                    connectionType = ConnectionType.SqlLite;
                }
                else if (connectionString.StartsWith("SQLSERVER:"))
                {
                    connectionType = ConnectionType.SqlServer;
                }
                else if (connectionString.StartsWith("ORACLE:"))
                {
                    connectionType = ConnectionType.Oracle;
                }
            }

            return connectionType;
        }
    }

}
