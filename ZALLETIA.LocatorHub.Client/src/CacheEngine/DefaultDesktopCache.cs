/*
 * Keeps serialized DataSets in process memory under a new GUID string, so a later call can fetch
 * an intermediate result by that id. SaveToCache writes the DataSet and its schema as XML bytes,
 * stamps a 30-minute expiry and records the entry in both static collections. OpenFromCache finds
 * the bytes and rebuilds the DataSet. The collections and the lock are static, so every instance
 * shares one store. Expired entries leave it only when ClearOldItems runs, during a save or a read
 * that finds data.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Web;
using System.IO;
using ZALLETIA.LocatorHub.Client.Configuration;

namespace ZALLETIA.LocatorHub.Client.CacheEngine
{
    [CacheEnginePlugIn("Default Desktop Engine", "Stores Intermediary results in a static Dictionary, in which the items expire after a set period of time.", null)]
    public class DefaultDesktopCache : ICacheProvider, IDisposable
    {
        /// <summary>
        /// Both collections hold the same CachedItem objects: the dictionary serves lookups by id
        /// and the list serves the expiry sweep, so any add or removal must touch both.
        /// </summary>
        private static Dictionary<string, CachedItem> _ItemLookup = new Dictionary<string, CachedItem>();
        private static List<CachedItem> _Items = new List<CachedItem>();

        /// <summary>
        /// Constructs an instance of the DefaultDesktopCache.
        /// </summary>
        /// <param name="inProperties">Unused in this implementation.</param>
        public DefaultDesktopCache(PlugInProperties inProperties)
        {
        }


        public DefaultDesktopCache()
        {
        }

        /// <summary>
        /// Static to match the static collections, so calls made through different instances are
        /// serialized as well.
        /// </summary>
        private static object mylock = new object();


        /// <summary>
        /// Open a dataset from the desktops cache
        /// </summary>
        /// <param name="inID"></param>
        /// <returns>DataSet</returns>
        public DataSet OpenFromCache(string inID)
        {
            lock (mylock)
            {
                byte[] data = null;

                if (_ItemLookup.ContainsKey(inID) == false)
                    return null;


                // Expiry is not checked on read: an entry past its expiry is still returned while
                // no sweep has removed it.
                data = _ItemLookup[inID].data;

                // SaveToCache stores a null DataSet as an empty array, so it comes back here as
                // null rather than as an empty DataSet.
                if (data == null || data.Length == 0)
                {
                    return null;
                }
                else
                {
                    MemoryStream ms = new MemoryStream(data);
                    DataSet ds = new DataSet();
                    
                    ClearOldItems();                    

                    ds.ReadXml(ms, XmlReadMode.ReadSchema);
                    return ds;
                }
            }
        }

        /// <summary>
        /// Save a dataset to the cache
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

                CachedItem ci = new CachedItem();
                ci.id = newID;
                ci.data = data;
                // A fixed expiry that reads do not extend: an item saved at minute 0 is removed by
                // the first sweep after minute 30.
                ci.expire = DateTime.Now.AddMinutes(30);


                _ItemLookup.Add(ci.id, ci);
                _Items.Add(ci);

                ClearOldItems();
            }

            return newID;
        }

        private void ClearOldItems()
        {
            try
            {
                // Expired items are gathered first and removed in a second loop, because removing
                // from _Items while enumerating it would throw.
                List<CachedItem> itemsToDelete = new List<CachedItem>();
                foreach (CachedItem ci in _Items)
                {
                    if (ci.expire < DateTime.Now)
                    {
                        itemsToDelete.Add(ci);
                    }
                }

                foreach (CachedItem ci in itemsToDelete)
                {
                    _Items.Remove(ci);
                    _ItemLookup.Remove(ci.id);
                }
            }
            catch
            {
            }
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
            disposed = true;
        }
        #endregion

        internal class CachedItem
        {
            public byte[] data;
            public DateTime expire;
            public string id;
        }
    }
}
