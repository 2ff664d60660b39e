using System;
using ZALLETIA.LocatorHub.Client.Configuration;

namespace ZALLETIA.LocatorHub.DataManipulation
{
    /// <summary>
    /// Base of the plug-ins the data-manipulation framework loads: each runs its tasks with the
    /// plug-in's properties, reports progress to the framework and stops when it is cancelled.
    /// </summary>
    public abstract class DataManipulationPlugIn
    {
        private PlugInProperties _Properties;
        private FrameworkNotification _Notify;

        public DataManipulationPlugIn(PlugInProperties inProperties, FrameworkNotification inNotify)
        {
            _Properties = inProperties;
            _Notify = inNotify;
        }

        /// <summary>
        /// The properties the plug-in was configured with
        /// </summary>
        protected PlugInProperties Properties
        {
            get { return _Properties; }
        }

        /// <summary>
        /// Hands the progress of a task to the framework; a total of -1 means it is not known.
        /// </summary>
        protected void RaiseDataManipulationTaskProgress(DataManipulationTask inTask, int inCount, int inTotal)
        {
            if (_Notify != null)
                _Notify.RaiseTaskProgress(inTask, inCount, inTotal);
        }

        /// <summary>
        /// True once the framework has asked the running task to stop
        /// </summary>
        protected bool HasBeenCancelled
        {
            get { return _Notify != null && _Notify.CancelRequested; }
        }
    }

    /// <summary>
    /// A job a plug-in offers the user: its name and what it does.
    /// </summary>
    public class DataManipulationTask
    {
        public DataManipulationTask(string inName, string inDescription)
        {
            Name = inName;
            Description = inDescription;
        }

        public string Name { get; private set; }
        public string Description { get; private set; }
    }

    public delegate void DataManipulationTaskProgressHandler(DataManipulationTask inTask, int inCount, int inTotal);

    /// <summary>
    /// The framework's side of a running plug-in: it hears each task's progress and holds the
    /// cancel request the plug-in polls.
    /// </summary>
    public class FrameworkNotification
    {
        private volatile bool _CancelRequested;

        public event DataManipulationTaskProgressHandler TaskProgress;

        public bool CancelRequested
        {
            get { return _CancelRequested; }
            set { _CancelRequested = value; }
        }

        public void RaiseTaskProgress(DataManipulationTask inTask, int inCount, int inTotal)
        {
            DataManipulationTaskProgressHandler handler = TaskProgress;
            if (handler != null)
                handler(inTask, inCount, inTotal);
        }
    }
}
