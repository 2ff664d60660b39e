using System;
using System.Data;

namespace ZALLETIA.LocatorHub.Client
{
    /// <summary>
    /// Defines the interface required to interact with a cache
    /// </summary>
    public interface ICacheProvider : IDisposable
    {
        /// <summary>
        ///  Retrieve a cached result from the cache and reconstitute it as a dataset
        /// </summary>
        /// <param name="inID">Retrieval id</param>
        /// <returns>Dataset</returns>
        DataSet OpenFromCache(string inID);

        /// <summary>
        /// Save a dataset to the cache
        /// </summary>
        /// <param name="inDataSet">Dataset</param>
        /// <returns>Retrieval id</returns>
        string SaveToCache(DataSet inDataSet);
    }
}
