/*
 * Stores serialized DataSets in the ASP.NET Cache of the HttpContext captured at construction,
 * keyed by a new GUID string. SaveToCache writes the DataSet and its schema as XML bytes and adds
 * them with a 30-minute absolute expiry. OpenFromCache rebuilds the DataSet and returns null when
 * the key is missing or expired, or when the entry holds empty data. An instance must be built on
 * a thread where HttpContext.Current is set.
 */
using System;
using System.Data;
using System.Web;
using System.IO;
using ZALLETIA.LocatorHub.Client.Configuration;



namespace ZALLETIA.LocatorHub.Client.CacheEngine
{
    /// <summary>
    /// Default Cache Engine that runs inside of ASP.NET
    /// </summary>
    [CacheEnginePlugIn("Default Web Cache Engine", "Stores Intermediary results in Application State inside of ASP.NET", null)]
    public class DefaultWebCache : ICacheProvider, IDisposable
    {
        /// <summary>
        /// Held per instance, so it serializes calls on this object only; other instances reach the
        /// same Cache without this lock.
        /// </summary>
        private object mylock = new object();
        private HttpContext _Context;

        /// <summary>
        /// Open a dataset from the cache
        /// </summary>
        /// <param name="inID"></param>
        /// <returns></returns>
        public DataSet OpenFromCache(string inID)
        {
            lock (mylock)
            {
                byte[] data = null;
                data = (byte[])_Context.Cache.Get(inID);

                if (data == null || data.Length == 0)
                {
                    return null;
                }
                else
                {
                    MemoryStream ms = new MemoryStream(data);
                    DataSet ds = new DataSet();
                    ds.ReadXml(ms, XmlReadMode.ReadSchema);
                    return ds;
                }
            }
        }
        public DefaultWebCache(PlugInProperties inProperties)
        {
            // HttpContext.Current is read once here, so the instance keeps using the context of
            // the thread that created it.
            this._Context = HttpContext.Current;
        }
        public DefaultWebCache()
        {
            this._Context = HttpContext.Current;
        }        

        /// <summary>
        /// Save a dataset
        /// </summary>
        /// <param name="inDataSet"></param>
        /// <returns>A unique id for the dataset</returns>
        public string SaveToCache(DataSet inDataSet)
        {
            string newID = Guid.NewGuid().ToString();
            lock (mylock)
            {
                MemoryStream ms = new MemoryStream();
                if (inDataSet != null)
                    inDataSet.WriteXml(ms, XmlWriteMode.WriteSchema);
                byte[] data = ms.ToArray();
                // A null DataSet is stored as an empty array, which OpenFromCache turns back into
                // null. Sliding expiry is off, so reads do not extend the 30 minutes.
                _Context.Cache.Add(newID, data, null, DateTime.Now.AddMinutes(30), System.Web.Caching.Cache.NoSlidingExpiration, System.Web.Caching.CacheItemPriority.Normal, null);
            }

            return newID;

        }



        #region IDisposable Members
        private bool disposed = false;

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        private void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                if (disposing)
                {
                    _Context = null;
                }
            }

            disposed = true;
        }
        #endregion
    }
}
