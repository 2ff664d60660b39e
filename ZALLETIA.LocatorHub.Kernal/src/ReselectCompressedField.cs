/*
 * Adds a BUNDLEREC column to a caller's DataTable and fills it by looking up each row's integer ID
 * in a database table, through a DataQueryAndCache connection. IDs are grouped by partition, each
 * partition is queried in batches, and every value fetched is kept on the instance so later calls
 * can fill the same IDs without querying again.
 */
using System;
using System.Data;
using System.Collections.Generic;
using ZALLETIA.LocatorHub.Kernal.DataQuery;

namespace ZALLETIA.LocatorHub.Kernal
{
    /// <summary>
    /// ONLY USED IN INTERNAL LOGIC SOLUTION
    /// Provides a Method to Expand Compressed Fields In Data Sources
    /// </summary>
    public class ReselectCompressedField
    {
        /// <summary>
        /// Base table name. When partitioning is on, the partition number is appended to it to form
        /// the table actually queried.
        /// </summary>
        private string _TableName;
        /// <summary>
        /// Zero or less means every ID is read from the base table itself.
        /// </summary>
        private int _PartitionSize = -1;
        /// <summary>
        /// ID to BUNDLEREC values fetched so far. This lives as long as the instance and is shared
        /// by every call.
        /// </summary>
        Dictionary<int, string> _FetchedIds = new Dictionary<int, string>();

        /// <summary>
        /// Construct a Compressed Field Selector that can expand
        /// </summary>
        /// <param name="inTableName">Table to Select From</param>
        public ReselectCompressedField(string inTableName, int inPartitionSize)
        {
            _TableName = inTableName;
            _PartitionSize = inPartitionSize;
        }

        /// <summary>
        /// Add BundleRec to the Data source
        /// </summary>
        /// <param name="dt"></param>
        public DataTable AddBundleRecColumn(DataTable dt, DataQueryAndCache conn)
        {
            Dictionary<int, List<int>> partitions = new Dictionary<int, List<int>>(); //For Very Large Tables
            Dictionary<int, DataRow> lootUpDataRow = new Dictionary<int, DataRow>();

            // A table that already has the column is returned as it is, with nothing fetched.
            if (dt.Columns.Contains("BUNDLEREC"))
            {
                return dt;
            }
            dt.Columns.Add("BUNDLEREC", typeof(string));
            foreach (DataRow row in dt.Rows)
            {
                // The ID column must be convertible to an int.
                int lid = Convert.ToInt32(row["ID"]);
                // IDs seen on an earlier call are filled from the instance map, so they need no
                // query.
                if(_FetchedIds.ContainsKey(lid)){
                    row["BUNDLEREC"] = _FetchedIds[lid];
                }else{
                    lootUpDataRow.Add(lid, row);
                    if (_PartitionSize <= 0)
                    {
                        // Key -1 stands for the unpartitioned base table; positive keys are
                        // partition numbers.
                        if (!partitions.ContainsKey(-1))
                        {
                            partitions.Add(-1, new List<int>());
                        }
                        partitions[-1].Add(lid);
                    }
                    else
                    {
                        // IDs go to partition ceil(id / size). For example, with size 1000, id
                        // 2500 gives ceil(2.5) = 3 and is read from the table name plus "3", while
                        // id 1000 gives 1.
                        int lpartiton = Convert.ToInt32(Math.Ceiling(Convert.ToDouble(lid) / Convert.ToDouble(_PartitionSize)));
                        if (!partitions.ContainsKey(lpartiton))
                        {
                            partitions.Add(lpartiton, new List<int>());
                        }
                        partitions[lpartiton].Add(lid);
                    }
                }
            }

            //Split Execution, as slow with OR statements when clusetering is low
            string lselectfrom = "";
            foreach (int lpartiton in partitions.Keys)
            {
                List<int> locatorIds = partitions[lpartiton];
                if (lpartiton < 0)
                {
                    lselectfrom = _TableName;
                }
                else
                {
                    lselectfrom = _TableName + lpartiton.ToString();
                }
                string lQuery = "";
                int index = 0;
                foreach (int id in locatorIds)
                {
                    index++;
                    // Runs the pending batch once it is full, then starts a new list with the
                    // current id. The first batch in a partition holds 800 ids, and because index
                    // restarts at 0 before the current id is added, each later full batch holds
                    // 801.
                    if (index > 800)
                    {
                        DateTime dts = DateTime.Now;
                        // Goes through DataQueryAndCache, so the same SQL text is answered from
                        // its cache after the first run.
                        DataTable dt3 = conn.ExecuteDataTable("SELECT ID, BUNDLEREC FROM " + lselectfrom + " WHERE ID IN (" + lQuery + ")");
                        if (conn._LastTrace != null)
                        {
                            conn._LastTrace.ExpandedBundleRec(DateTime.Now.Subtract(dts).TotalSeconds);
                        }
                        foreach (DataRow rec in dt3.Rows)
                        {
                            // Each returned value is written both to the instance map and to the
                            // matching caller row.
                            _FetchedIds.Add(Convert.ToInt32(rec["ID"]), rec["BUNDLEREC"].ToString());
                            lootUpDataRow[Convert.ToInt32(rec["ID"])]["BUNDLEREC"] = rec["BUNDLEREC"].ToString();
                        }
                        lQuery = "";
                        index = 0;
                    }
                    if (!string.IsNullOrEmpty(lQuery))
                    {
                        lQuery += ",";
                    }
                    lQuery += id.ToString();
                }
                // Queries whatever ids are left after the last full batch.
                if (!string.IsNullOrEmpty(lQuery))
                {
                    DateTime dts = DateTime.Now;
                    DataTable dt1 = conn.ExecuteDataTable("SELECT ID, BUNDLEREC FROM " + lselectfrom + " WHERE ID IN (" + lQuery + ")");
                    if (conn._LastTrace != null)
                    {
                        conn._LastTrace.ExpandedBundleRec(DateTime.Now.Subtract(dts).TotalSeconds);
                    }
                    foreach (DataRow rec in dt1.Rows)
                    {
                        _FetchedIds.Add(Convert.ToInt32(rec["ID"]), rec["BUNDLEREC"].ToString());
                        lootUpDataRow[Convert.ToInt32(rec["ID"])]["BUNDLEREC"] = rec["BUNDLEREC"].ToString();
                    }
                    lQuery = "";
                }
            }
            // The caller's table is changed in place. Rows whose ID the database did not return
            // keep DBNull in BUNDLEREC.
            return dt;
        }
    }
}
