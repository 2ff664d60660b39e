/*
 * Describes a load command that is set up through Init with connections, properties and a locator,
 * then runs DoWork on a data-manipulation task.
 */
using ZALLETIA.LocatorHub.Framework.Connectivity;
using ZALLETIA.LocatorHub.DataManipulation;

namespace ZALLETIA.LocatorHub.Kernal.Commands
{
    public interface ILoadCommand<q,t>
    {
        void Init(ConnectionWrapper connections, t properties, q locator);
        void DoWork(DataManipulationTask dataManipulationTask);
        string Description { get; }

    }
}
