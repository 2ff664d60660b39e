/*
 * Adapts an ICacheProvider to the CacheEngine base type: loading and saving a DataSet go straight
 * to the provider given to the constructor, and the cache identifier comes from that provider.
 */
using System.Data;
using ZALLETIA.GazOps.Framework.GazopsCore;
using ZALLETIA.LocatorHub.Client;

namespace ZALLETIA.LocatorHub.Locator.GazOps
{
    class GazOpsCacheWrapper : CacheEngine
    {
        ICacheProvider _Cache = null;

        public GazOpsCacheWrapper(ICacheProvider inCache) : base ()
        {
            _Cache = inCache;
        }

        public override DataSet LoadDatasetFromCache(string casheID)
        {
            return _Cache.OpenFromCache(casheID);
        }

        public override string SaveDatasetToCache(DataSet cacheDataSet)
        {
            return _Cache.SaveToCache(cacheDataSet);
        }
    }
}
