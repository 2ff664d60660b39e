/*
 * Gives add-in code access to the hosting ArcMap application and its map document. The first
 * AddInStartupObject to be initialized becomes a static singleton that collects the hook objects
 * passed to Initialize. ArcMap.Application asks GetHook for the first hook that is an IApplication
 * and caches it, so it only finds one after Initialize has run.
 */
using System;
using System.Collections.Generic;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.Desktop.AddIns;

namespace UniformGazetteerAddin
{
    /// <summary>
    /// A class for providing access to the hosting ArcMap application.
    /// </summary>
    internal static class ArcMap
    {
        /// <summary>
        /// Stays null until a hook is found, so a read before Initialize returns null and the
        /// lookup is retried on the next read.
        /// </summary>
        private static IApplication s_app = null;

        public static IApplication Application
        {
            get
            {
                if (s_app == null)
                    s_app = Internal.AddInStartupObject.GetHook<IApplication>();

                return s_app;
            }
        }

        public static IMxDocument Document
        {
            get
            {
                // Gives null both when there is no application and when its document is not an
                // IMxDocument.
                if (Application != null)
                    return Application.Document as IMxDocument;

                return null;
            }
        }
    }

    namespace Internal
    {
        [StartupObjectAttribute()]
        public sealed partial class AddInStartupObject : AddInEntryPoint
        {
            private static AddInStartupObject _sAddInHostManager;
            private List<object> m_addinHooks = null;

            public AddInStartupObject()
            {
            }

            protected override bool Initialize(object hook)
            {
                // Only the first instance initialized becomes the singleton, and later instances
                // add their hook to its list.
                bool createSingleton = _sAddInHostManager == null;
                if (createSingleton)
                {
                    _sAddInHostManager = this;
                    m_addinHooks = new List<object>();
                    m_addinHooks.Add(hook);
                }
                else if (!_sAddInHostManager.m_addinHooks.Contains(hook))
                    _sAddInHostManager.m_addinHooks.Add(hook);

                // True only for the instance that became the singleton. A later hook that is
                // already in the list, by Contains equality, is not added again.
                return createSingleton;
            }

            protected override void Shutdown()
            {
                // After this, GetHook returns null until another instance is initialized.
                _sAddInHostManager = null;
                m_addinHooks = null;
            }

            internal static T GetHook<T>() where T : class
            {
                if (_sAddInHostManager != null)
                {
                    // Hooks are searched in the order they were added, so the first one that is a
                    // T wins.
                    foreach (object o in _sAddInHostManager.m_addinHooks)
                    {
                        if (o is T)
                            return o as T;
                    }
                }

                return null;
            }

            // Expose this instance of Add-in class externally
            public static AddInStartupObject GetThis()
            {
                return _sAddInHostManager;
            }
        }
    }
}
