using System;
using System.Collections.Generic;
using ZALLETIA.LocatorHub.Framework.Connectivity;
using ZALLETIA.LocatorHub.DataManipulation;

namespace ZALLETIA.LocatorHub.Kernal.Commands
{
    /// <summary>
    /// Manages the list of commands available for a locator
    /// </summary>
    public class CommandCollection<q,t>
    {
        /// <summary>
        /// The wrapper is created empty here and the same instance is handed to every command in
        /// Init, so connections assigned to it later are seen by all of them.
        /// </summary>
        public CommandCollection(t properties,q locator)
        {
            Connections = new ConnectionWrapper();

            this.Properties = properties;
            this.Locator = locator;
           
            Commands = new Dictionary<string, ILoadCommand<q, t>>();
        }

        private Dictionary<string, ILoadCommand<q, t>> Commands { get; set; }
        
        //the properties class to be used within the commands
        public t Properties { get; set; }
        public q Locator { get; set; }
        public ConnectionWrapper Connections { get; set; }

        /// <summary>
        /// Adds a command to the collection
        /// </summary>
        /// <param name="name"></param>
        /// <param name="loadCommand"></param>
        public void AddLoadCommand(string name, ILoadCommand<q, t> loadCommand)
        {
            //initialise the command to the current data provider and storage location
            loadCommand.Init(Connections, this.Properties, Locator);
            // Init runs before the name is checked, so a duplicate name still initialises the
            // command before Dictionary.Add throws ArgumentException.
            this.Commands.Add(name, loadCommand);
        }

        /// <summary>
        /// Runs the designated Load Command
        /// </summary>
        /// <param name="name"></param>
        public void RunLoadCommand(string name, DataManipulationTask dataManipulationTask)
        {
            // An unknown name throws KeyNotFoundException.
            Commands[name].DoWork(dataManipulationTask);
        }

        /// <summary>
        /// Generates the commandcollection as a set of datamanipulation tasks that can be offered to the user
        /// </summary>
        /// <returns></returns>
        public List<DataManipulationTask> ToDataManipulationTasks()
        {
            List<DataManipulationTask> items = new List<DataManipulationTask>();
            foreach (string key in Commands.Keys)
            {
                items.Add(new DataManipulationTask(key, Commands[key].Description));
            }
            return items;
        }
    }

    /// <summary>
    /// Runs its child commands in array order as one unit against the shared connections.
    /// </summary>
    public class CompositeCommand<q, t> : ILoadCommand<q, t>
    {
        ILoadCommand<q, t>[] _commands;
        public ConnectionWrapper Connections { get; set; }
        public t Properties { get; set; }
        public q Locator { get; set; }

        public CompositeCommand(params ILoadCommand<q, t>[] commands)
        {
            _commands = commands;
        }

        public void Init(ConnectionWrapper connections, t properties, q locator)
        {
            this.Connections = connections;
            this.Properties = properties;
            this.Locator = locator;
            foreach (ILoadCommand<q, t> command in _commands)
            {
                // Every child receives the same wrapper, properties and locator as the composite.
                command.Init(Connections, this.Properties, Locator);
            }
        }

        public void DoWork(ZALLETIA.LocatorHub.DataManipulation.DataManipulationTask dataManipulationTask)
        {
            // Attempt to start a tansaction size. We want write locks to only be occquring in a single thread.
            Connections.Connection.StartTransaction();

            // The first child that throws stops the rest, so later commands never run after a
            // failure.
            try
            {
                //run all the commands
                foreach (ILoadCommand<q, t> command in _commands)
                {
                    command.DoWork(dataManipulationTask);
                }

            }
            catch (Exception)
            {
                // If the transaction is still active then take a rollback
                if (Connections.SecondWriteConnection.InnerTransaction != null)
                {
                    // Rollback is attempted only where InnerTransaction is set, so a connection
                    // with no open transaction is left untouched.
                    Connections.SecondWriteConnection.RollbackTransaction();
                }
                if (Connections.Connection.InnerTransaction != null)
                {
                    Connections.Connection.RollbackTransaction();
                }
                // The bare rethrow hands the original exception and stack to the caller once
                // rollback has been done.
                throw;
            }
            // Commit the transaction
                Connections.Connection.CommitTransaction();

        }

        public string Description
        {
            get { return "Builds statistics"; }
        }
    }

    public class ConnectionWrapper
    {
        /// <summary>
        /// Connection for any data from a database (actually implementation) 
        /// </summary>
        public DataConnection Connection { get; set; }
        /// <summary>
        /// Secondary connection for any data from a database (actually implementation) 
        /// </summary>
        public DataConnection SecondWriteConnection { get; set; }
        /// <summary>
        /// Connection dedicated for any reading from a database and any analyses (actuall implementation)
        /// </summary>
        public DataConnection ReadConnection { get; set; }        
        /// <summary>
        /// Connection dedicated for publishing of themes to a database
        /// </summary>
        public SpatialTheme.ThemePublishProvider ThemeConnection { get; set; }

    }
}
