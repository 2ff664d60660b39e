/*
 * Describes a record of CSV fields that validates itself, giving an error message, and loads into
 * a named table over a connection.
 */
using ZALLETIA.LocatorHub.Framework.Connectivity;

namespace ZALLETIA.LocatorHub.Kernal.Commands
{
    public interface IRecord
    {
        string[] CSVRecord { get; set; }
        bool Validate(out string errorMessage);
        string Load(string tableName, ZALLETIA.LocatorHub.Framework.Connectivity.IDataConnection connection, int recordsInTransaction, bool FileTypeIsFull);
    }
}
