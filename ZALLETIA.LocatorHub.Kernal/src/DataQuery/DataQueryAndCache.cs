using System;
using System.Collections.Generic;
using ZALLETIA.LocatorHub.Framework.Connectivity;
using ZALLETIA.LocatorHub.Kernal.Diagnostics;
using System.Data;

namespace ZALLETIA.LocatorHub.Kernal.DataQuery
{
    /// <summary>
    /// ONLY USED IN INTERNAL LOGIC SOLUTION
    /// Provides a Query Cache on Database Connection
    /// </summary>
    /// <remarks>
    /// Should only be used in sharing data between the existing framework after caching has occured. The use
    /// of this class is for internal solution purposes.
    /// </remarks>
    public class DataQueryAndCache
    {
        private DataConnection _Conn;
        internal DiagnosticTrace _LastTrace;
        /// <summary>
        /// The cache key is the exact SQL text, so queries that differ only in spacing or case are
        /// cached separately. Entries are never removed or expired while this instance lives.
        /// </summary>
        Dictionary<string, DataTable> _Cache = new Dictionary<string, DataTable>();

        /// <summary>
        /// Construct the data query manager.
        /// </summary>
        /// <param name="inConn"></param>
        public DataQueryAndCache(DataConnection inConn, DiagnosticTrace inTrace)
        {
            _Conn = inConn;
            _LastTrace = inTrace;
        }

        /// <summary>
        /// Check if the specified SQL already has cache results.
        /// </summary>
        /// <param name="sSQL"></param>
        /// <returns></returns>
        public bool HasCachedQuery(string sSQL)
        {
            return _Cache.ContainsKey(sSQL);
        }

        /// <summary>
        /// Execute the specified SQL using a datatable. When the framework dies, the data will no longer be stored.
        /// This supports queries of the form update, create etc.
        /// </summary>
        /// <param name="sSQL"></param>
        public DataTable ExecuteDataTable(string sSQL)
        {
            DataTable ldt = null;

            try
            {
                // A cached result is returned as the same DataTable instance, so changes a caller
                // makes to it are seen by later callers.
                ldt = GetCachedQueryResult(sSQL);

                if (ldt == null)
                {
                    DateTime dt1 = DateTime.Now;
                    ldt = _Conn.ExecuteDataTable(sSQL, null);
                    if (_LastTrace != null)
                    {
                        _LastTrace.ExecutedDatabaseQuery(sSQL, DateTime.Now.Subtract(dt1).TotalSeconds, ldt.Rows.Count);
                    }
                    // The result is only cached after a successful execution. A failed query
                    // throws before this point and is retried next time. Statements that return
                    // no columns (update, create etc.) are not cached so they run on every call.
                    if (ldt.Columns.Count > 0)
                    {
                        AddQueryResultsToQueryCache(sSQL, ldt);
                    }
                }
                else
                {
                    if (_LastTrace != null)
                    {
                        _LastTrace.UsedCachedDatabaseQuery(sSQL, ldt.Rows.Count);
                    }
                }
            }
            catch (Exception ex)
            {
                // Trace The Exception
                try
                {
                    if (_LastTrace != null)
                    {
                        _LastTrace.ExceptionOccuredExecutingDatabaseQuery(ex, sSQL);
                    }
                }
                catch (Exception)
                {
                }

                //Rethrow The Exception
                throw ex;
            }

            return ldt;
        }

        /// <summary>
        /// Execute the specified SQL with parameters using a datatable. The results are not cached.
        /// </summary>
        /// <param name="sSQL"></param>
        public DataTable ExecuteDataTable(string sSQL, object[] inparams)
        {
            // This overload never reads from or writes to the cache, because parameter values are
            // not part of the key.
            System.Data.DataTable ldt = null;

            try
            {
                DateTime dt1 = DateTime.Now;
                ldt = _Conn.ExecuteDataTable(sSQL, inparams);
                if (_LastTrace != null)
                {
                    _LastTrace.ExecutedDatabaseQuery(sSQL, DateTime.Now.Subtract(dt1).TotalSeconds, ldt.Rows.Count);
                }
            }
            catch (Exception ex)
            {
                // Trace The Exception
                try
                {
                    if (_LastTrace != null)
                    {
                        _LastTrace.ExceptionOccuredExecutingDatabaseQuery(ex, sSQL);
                    }
                }
                catch (Exception)
                {
                }
                
                //Rethrow The Exception
                throw ex;
            }
            return ldt;
        }

        /// <summary>
        /// Supports Adding of Records to Cache - For Situations Where Update used and Database Cache should be
        /// Populated.
        /// </summary>
        /// <param name="inQueryText">Query Text</param>
        /// <param name="dt">Data Table To Add In</param>
        public void AddQueryResultsToQueryCache(string inQueryText, DataTable dt)
        {
            // The first result stored for a given SQL text wins. Later adds for the same text are
            // ignored.
            if (!_Cache.ContainsKey(inQueryText))
            {
                _Cache.Add(inQueryText, dt);
            }
        }

        /// <summary>
        /// Provides a Method to Fetch a Cached Query Result
        /// </summary>
        /// <param name="inQueryText"></param>
        /// <returns></returns>
        protected DataTable GetCachedQueryResult(string inQueryText)
        {
            if (!_Cache.ContainsKey(inQueryText))
            {
                return null;
            }
            
            return _Cache[inQueryText];
        }

    }
}
