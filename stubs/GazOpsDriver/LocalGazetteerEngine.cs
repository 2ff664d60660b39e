// Stand-in (stubs/): the local gazetteer driver's AddressMatchEngine (007) over the made-up data set
// LocalGazetteer.xml. Each lookup answers with the GAZOPS_DATA_REQUEST XML that GazopsClient's callers
// read (009's dialogs, 006's targets); the gazetteer service stand-in answers through it too.
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml;
using ZALLETIA.GazOps.Framework.GazopsCore;

namespace GazOpsStubs
{
    public class LocalGazetteerEngine : AddressMatchEngine
    {
        /// <summary>A drill-down query matching more addresses than this, with nothing picked, is too vague.</summary>
        public const int VagueLimit = 20;
        public const string NoMatch = "No Match Found";
        public static readonly string[] Operations = { "postcode", "street", "placename", "address", "addressNIgeocode", "postcodegeocode", "fetchrecord", "addressalias" };
        readonly GazetteerData mData;
        readonly MemoryCacheEngine mOwnCache = new MemoryCacheEngine();

        /// <summary>
        /// config is the driver's CONFIG: PROPERTY_GROUP DATA, PROPERTY DATA_FILE names the data set,
        /// blank or missing for LocalGazetteer.xml beside the driver.
        /// </summary>
        public LocalGazetteerEngine(XmlDocument config)
        {
            XmlNode file = config == null ? null : config.SelectSingleNode("//PROPERTY_GROUP[@name='DATA']/PROPERTY[@name='DATA_FILE']");
            mData = GazetteerData.Load(file == null || file.InnerText.Trim() == "" ? DefaultDataFile : file.InnerText.Trim());
        }

        public static string DefaultDataFile
        {
            get { return Path.Combine(Path.GetDirectoryName(typeof(LocalGazetteerEngine).Assembly.Location), "LocalGazetteer.xml"); }
        }

        #region reply XML

        public static XmlDocument Reply(string result)
        {
            XmlDocument d = new XmlDocument();
            d.LoadXml("<GAZOPS_DATA_REQUEST><OPERATION_RESULT/></GAZOPS_DATA_REQUEST>");
            d.DocumentElement.FirstChild.InnerText = result;
            return d;
        }

        public static XmlElement Add(XmlNode parent, string name, string text = null)
        {
            XmlElement e = (parent.OwnerDocument ?? (XmlDocument)parent).CreateElement(name);
            if (text != null) e.InnerText = text;
            parent.AppendChild(e);
            return e;
        }

        static string Num(double value)
        {
            return value.ToString(CultureInfo.InvariantCulture);
        }

        static XmlElement AddF(XmlNode parent, string name, string value)
        {
            XmlElement f = Add(parent, "F");
            Add(f, "N", name);
            return Add(f, "V", value);
        }

        static void AddPoint(XmlNode parent, GazRecord r, bool asFields)
        {
            string[] names = { "GAZOPS_EASTING", "GAZOPS_NORTHING", "GAZOPS_MINX", "GAZOPS_MINY", "GAZOPS_MAXX", "GAZOPS_MAXY" };
            double[] values = new[] { r.E, r.N }.Concat(r.Extent ?? new double[0]).ToArray();
            for (int i = 0; i < values.Length; i++)
            {
                if (asFields) AddF(parent, names[i], Num(values[i])); else Add(parent, names[i], Num(values[i]));
            }
        }

        /// <summary>The F/N/V fields of a record: ids, description, formatted address, point, extent, the rest.</summary>
        static void AddFields(XmlNode parent, GazRecord r)
        {
            if (r.Uprn == null && r.Id == r.Postcode)
            {
                AddF(parent, "POSTCODE", r.Id);
            }
            else
            {
                AddF(parent, "GAZOPS_UNIQUE_ID", r.Uprn ?? r.Id);
                if (r.Uprn != null) AddF(parent, "GAZOPS_ALIAS_ID", r.Id);
                AddF(parent, "GAZOPS_DESCRIPTION", r.Description);
            }
            if (r.Lines != null)
            {
                XmlElement v = AddF(parent, "GAZOPS_FORMATTED_ADDRESS", null);
                v.SetAttribute("tp", "xml");
                foreach (string line in r.Lines) Add(v, "ADDLINE", line);
            }
            AddPoint(parent, r, true);
            foreach (KeyValuePair<string, string> f in r.Fields) AddF(parent, f.Key, f.Value);
        }

        static XmlDocument PickList(List<KeyValuePair<GazRecord, double>> found, int maxRecords, bool withCoordinates)
        {
            if (found.Count == 0) return Reply(NoMatch);
            XmlDocument d = Reply("matches");
            Add(d.DocumentElement, "COORDINATES", withCoordinates ? "included" : "fetch");
            XmlElement list = Add(d.DocumentElement, "PICK_LIST");
            int id = 0;
            foreach (KeyValuePair<GazRecord, double> f in maxRecords > 0 ? found.Take(maxRecords) : found)
            {
                XmlElement e = Add(list, "PICK_LIST_ENTRY");
                e.SetAttribute("id", (++id).ToString());
                Add(e, "IDENTITY", f.Key.Id);
                Add(e, "DESCRIPTION", f.Key.Description);
                Add(e, "SCORE", Num(f.Value));
                if (withCoordinates) AddPoint(e, f.Key, false);
            }
            return d;
        }

        /// <summary>One row per node at rowPath, one string column per F field or child element.</summary>
        static DataSet AsDataSet(XmlDocument reply, string rowPath)
        {
            DataSet ds = new DataSet("GAZOPS_DATA");
            DataTable t = ds.Tables.Add("RESULTS");
            foreach (XmlNode row in reply.SelectNodes(rowPath))
            {
                DataRow r = t.NewRow();
                foreach (XmlElement c in row.ChildNodes)
                {
                    string name = c.Name == "F" ? c["N"].InnerText : c.Name;
                    if (!t.Columns.Contains(name)) t.Columns.Add(name);
                    r[name] = c.Name == "F" ? c["V"].InnerText : c.InnerText;
                }
                t.Rows.Add(r);
            }
            return ds;
        }

        #endregion

        #region AddressMatchEngine

        public XmlDocument PostcodeMatchAsXML(string sPostcode, GazopsEnvelope envelope)
        {
            GazRecord r = mData.FindPostcode(sPostcode);
            if (r == null || !r.Within(envelope)) return Reply(NoMatch);
            XmlDocument d = Reply("success");
            XmlElement m = Add(d.DocumentElement, "POSTCODE_MATCH");
            Add(m, "POSTCODE", r.Id);
            Add(m, "GAZOPS_EASTING", Num(r.E));
            Add(m, "GAZOPS_NORTHING", Num(r.N));
            AddFields(Add(m, "FIELDS"), r);
            return d;
        }

        /// <summary>Finds the postcode in a line of text and answers as PostcodeMatchAsXML.</summary>
        public XmlDocument PostcodeGeoCodeAsXML(string sPostcodeLine, GazopsEnvelope envelope)
        {
            Match m = Regex.Match((sPostcodeLine ?? "").ToUpperInvariant(), "[A-Z]{1,2}[0-9][0-9A-Z]? *[0-9][A-Z]{2}");
            return PostcodeMatchAsXML(m.Success ? m.Value : "", envelope);
        }

        /// <summary>Streets come with their coordinates; the caller uses the picked entry as it stands.</summary>
        public XmlDocument StreetMatchAsXML(string sStreetDescription, bool bFuzzy, GazopsEnvelope envelope, int lMaxReturnRecords)
        {
            return PickList(GazetteerData.Search(mData.Streets, sStreetDescription, bFuzzy, envelope), lMaxReturnRecords, true);
        }

        /// <summary>
        /// Size is the population; a limit of 0 or less is no limit. Places come without coordinates
        /// (COORDINATES "fetch"): the caller fetches the picked one with FetchRecord.
        /// </summary>
        public XmlDocument PlaceNameMatchAsXML(string sPlaceDescription, bool bFuzzy, long lPlaceNameSizeMax, long lPlaceNameSizeMin, GazopsEnvelope envelope, int lMaxReturnRecords)
        {
            IEnumerable<GazRecord> places = mData.Places.Where(p => (lPlaceNameSizeMax <= 0 || p.Size <= lPlaceNameSizeMax) && p.Size >= lPlaceNameSizeMin);
            return PickList(GazetteerData.Search(places, sPlaceDescription, bFuzzy, envelope), lMaxReturnRecords, false);
        }

        public XmlDocument FetchRecordAsXML(eGazopsOperationTypes recordType, string recordID, GazopsEnvelope envelope)
        {
            GazRecord r;
            switch (recordType)
            {
                case eGazopsOperationTypes.eGazopsPlaceName: r = mData.Places.FirstOrDefault(p => p.Id == recordID); break;
                case eGazopsOperationTypes.eGazopsStreet: r = mData.Streets.FirstOrDefault(s => s.Id == recordID); break;
                case eGazopsOperationTypes.eGazopsPostcode:
                case eGazopsOperationTypes.eGazopsPostcodeGeocode: r = mData.FindPostcode(recordID); break;
                default: r = mData.Addresses.FirstOrDefault(a => a.Id == recordID) ?? mData.Addresses.FirstOrDefault(a => a.Uprn == recordID); break;
            }
            if (r == null || !r.Within(envelope)) return Reply(NoMatch);
            XmlDocument d = Reply("success");
            AddFields(Add(d.DocumentElement, "FETCHED_RECORD"), r);
            return d;
        }

        /// <summary>Every address row (alias) sharing the unique id; an alias id finds its siblings too.</summary>
        public XmlDocument FetchAddressAliasAsXML(string UniqueAddressID, GazopsEnvelope envelope)
        {
            GazRecord own = mData.Addresses.FirstOrDefault(a => a.Uprn == UniqueAddressID || a.Id == UniqueAddressID);
            List<GazRecord> aliases = own == null ? new List<GazRecord>() : mData.Addresses.Where(a => a.Uprn == own.Uprn && a.Within(envelope)).ToList();
            if (aliases.Count == 0) return Reply(NoMatch);
            XmlDocument d = Reply("success");
            foreach (GazRecord a in aliases) AddFields(Add(d.DocumentElement, "ADDRESS_ALIAS"), a);
            return d;
        }

        /// <summary>
        /// Matches the query against the addresses (the candidate set is kept in the cache under CACHE_ID,
        /// so a later call with that queryReference narrows it without searching again), applies every
        /// PICKLIST_CRITERIA/CRITERIA (FIELD TOWN or STREET, VALUE as picked) and singleAddressSelect (an
        /// alias id), then answers: none, or more than VagueLimit with nothing picked, "No Match Found" (with
        /// GAZOPS_VAGUE when too many); one, an ADDRESS_MATCH; else a pick list of the towns, or when one
        /// town the streets, or when one street the addresses themselves (FINAL true).
        /// </summary>
        public XmlDocument DrillDownAddressQuery(string sAddressQueryString, string picklistcriteria, string singleAddressSelect, string queryReference, bool bFuzzy, CacheEngine cacheEngine, GazopsEnvelope envelope)
        {
            CacheEngine cache = cacheEngine ?? mOwnCache;
            string cacheId = queryReference;
            List<KeyValuePair<GazRecord, double>> found = FromCache(cache, queryReference, sAddressQueryString, bFuzzy, envelope);
            if (found == null)
            {
                found = GazetteerData.Search(mData.Addresses, sAddressQueryString, bFuzzy, envelope);
                cacheId = cache.SaveDatasetToCache(ToCache(found, sAddressQueryString, bFuzzy, envelope));
            }
            bool picked = false;
            if (!string.IsNullOrEmpty(picklistcriteria))
            {
                XmlDocument criteria = new XmlDocument();
                criteria.LoadXml(picklistcriteria);
                foreach (XmlNode c in criteria.SelectNodes("//CRITERIA"))
                {
                    string field = c.SelectSingleNode("FIELD").InnerText, value = c.SelectSingleNode("VALUE").InnerText;
                    found = found.Where(f => Level(field, f.Key) == value).ToList();
                    picked = true;
                }
            }
            if (!string.IsNullOrEmpty(singleAddressSelect))
            {
                found = found.Where(f => f.Key.Id == singleAddressSelect).ToList();
                picked = true;
            }
            if (found.Count == 0 || (found.Count > VagueLimit && !picked))
            {
                XmlDocument none = Reply(NoMatch);
                if (found.Count > 0) Add(none.DocumentElement, "GAZOPS_VAGUE");
                return none;
            }
            XmlDocument d = Reply("success");
            Add(d.DocumentElement, "CACHE_ID", cacheId);
            if (found.Count == 1)
            {
                XmlElement m = Add(d.DocumentElement, "ADDRESS_MATCH");
                AddF(m, "GAZOPS_SCORE", Num(found[0].Value));
                AddFields(m, found[0].Key);
                return d;
            }
            string level = found.Select(f => f.Key.Town).Distinct().Count() > 1 ? "TOWN"
                : found.Select(f => f.Key.StreetId).Distinct().Count() > 1 ? "STREET" : "ADDRESS";
            XmlElement list = Add(d.DocumentElement, "PICK_LIST");
            int id = 0;
            foreach (IGrouping<string, KeyValuePair<GazRecord, double>> g in found.GroupBy(f => Level(level, f.Key)))
            {
                GazRecord first = g.First().Key;
                XmlElement e = Add(list, "PICK_LIST_ENTRY");
                e.SetAttribute("id", (++id).ToString());
                Add(e, "IDENTITY", g.Key);
                Add(e, "CRITERIA_FIELD", level);
                Add(e, "DESCRIPTION", level == "TOWN" ? first.Town : level == "STREET" ? mData.Streets.First(s => s.Id == first.StreetId).Description : first.Description);
                Add(e, "SCORE", Num(g.Max(f => f.Value)));
                Add(e, "FINAL", level == "ADDRESS" ? "true" : "false");
            }
            return d;
        }

        static string Level(string field, GazRecord address)
        {
            return field == "TOWN" ? address.Town : field == "STREET" ? address.StreetId : address.Id;
        }

        static DataSet ToCache(List<KeyValuePair<GazRecord, double>> found, string query, bool fuzzy, GazopsEnvelope envelope)
        {
            DataSet ds = new DataSet("GAZOPS_DRILL_DOWN");
            DataTable meta = ds.Tables.Add("META");
            meta.Columns.Add("QUERY");
            meta.Columns.Add("FUZZY");
            meta.Columns.Add("ENVELOPE");
            meta.Rows.Add(query, fuzzy.ToString(), envelope == null ? "" : envelope.CastToString());
            DataTable candidates = ds.Tables.Add("CANDIDATES");
            candidates.Columns.Add("ALIAS_ID");
            candidates.Columns.Add("SCORE", typeof(double));
            foreach (KeyValuePair<GazRecord, double> f in found) candidates.Rows.Add(f.Key.Id, f.Value);
            return ds;
        }

        /// <summary>The cached candidates of this same query, or null when the cache holds none.</summary>
        List<KeyValuePair<GazRecord, double>> FromCache(CacheEngine cache, string cacheId, string query, bool fuzzy, GazopsEnvelope envelope)
        {
            if (string.IsNullOrEmpty(cacheId)) return null;
            DataSet ds = cache.LoadDatasetFromCache(cacheId);
            if (ds == null || !ds.Tables.Contains("META") || !ds.Tables.Contains("CANDIDATES")) return null;
            DataRow meta = ds.Tables["META"].Rows[0];
            if (Convert.ToString(meta["QUERY"]) != (query ?? "") || Convert.ToString(meta["FUZZY"]) != fuzzy.ToString()
                || Convert.ToString(meta["ENVELOPE"]) != (envelope == null ? "" : envelope.CastToString())) return null;
            return ds.Tables["CANDIDATES"].Rows.Cast<DataRow>()
                .Select(r => new KeyValuePair<GazRecord, double>(mData.Addresses.First(a => a.Id == Convert.ToString(r["ALIAS_ID"])), Convert.ToDouble(r["SCORE"]))).ToList();
        }

        /// <summary>
        /// Non-interactive: the best address when it scores above every other, else "No Match Found". The
        /// point comes as GAZOPS_EASTING and GAZOPS_NORTHING elements, the record as F fields.
        /// </summary>
        public XmlDocument AddressGeocodeNIAsXML(string sAddress, GazopsEnvelope envelope, bool bFuzzyMatch)
        {
            List<KeyValuePair<GazRecord, double>> found = GazetteerData.Search(mData.Addresses, sAddress, bFuzzyMatch, envelope);
            if (found.Count == 0 || (found.Count > 1 && found[1].Value >= found[0].Value)) return Reply(NoMatch);
            XmlDocument d = Reply("success");
            XmlElement g = Add(d.DocumentElement, "GEOCODED_ADDRESS");
            Add(g, "GAZOPS_EASTING", Num(found[0].Key.E));
            Add(g, "GAZOPS_NORTHING", Num(found[0].Key.N));
            AddF(g, "GAZOPS_SCORE", Num(found[0].Value));
            AddFields(g, found[0].Key);
            return d;
        }

        public XmlDocument DriverCapabilities()
        {
            XmlDocument d = Reply("success");
            XmlElement caps = Add(d.DocumentElement, "DRIVER_CAPABILITIES");
            XmlElement ops = Add(caps, "OPERATIONS_SUPPORT");
            foreach (string op in Operations) Add(ops, "OPERATION", "true").SetAttribute("type", op);
            Add(caps, "COORDINATE_TYPE", "British National Grid").SetAttribute("srid", "27700");
            return d;
        }

        public DataSet AddressMatch(string sAddressString, bool bFuzzyMatch, GazopsEnvelope envelope)
        {
            XmlDocument d = Reply("success");
            foreach (KeyValuePair<GazRecord, double> f in GazetteerData.Search(mData.Addresses, sAddressString, bFuzzyMatch, envelope))
            {
                XmlElement m = Add(d.DocumentElement, "ADDRESS_MATCH");
                AddF(m, "GAZOPS_SCORE", Num(f.Value));
                AddFields(m, f.Key);
            }
            return AsDataSet(d, "//ADDRESS_MATCH");
        }

        public DataSet PostcodeMatch(string sPostcode, GazopsEnvelope envelope)
        {
            return AsDataSet(PostcodeMatchAsXML(sPostcode, envelope), "//POSTCODE_MATCH/FIELDS");
        }

        public DataSet StreetMatch(string sStreetDescription, bool bFuzzy, GazopsEnvelope envelope)
        {
            return AsDataSet(StreetMatchAsXML(sStreetDescription, bFuzzy, envelope, 0), "//PICK_LIST_ENTRY");
        }

        public DataSet PlaceNameMatch(string sPlaceDescription, bool bFuzzy, long lPlaceNameSizeMax, long lPlaceNameSizeMin, GazopsEnvelope envelope)
        {
            return AsDataSet(PlaceNameMatchAsXML(sPlaceDescription, bFuzzy, lPlaceNameSizeMax, lPlaceNameSizeMin, envelope, 0), "//PICK_LIST_ENTRY");
        }

        public DataSet FetchRecord(eGazopsOperationTypes recordType, string recordID, GazopsEnvelope envelope)
        {
            return AsDataSet(FetchRecordAsXML(recordType, recordID, envelope), "//FETCHED_RECORD");
        }

        public DataSet FetchAddressAlias(string UniqueAddressID, GazopsEnvelope envelope)
        {
            return AsDataSet(FetchAddressAliasAsXML(UniqueAddressID, envelope), "//ADDRESS_ALIAS");
        }

        public DataSet PostcodeGeoCode(string sPostcodeLine, GazopsEnvelope envelope)
        {
            return AsDataSet(PostcodeGeoCodeAsXML(sPostcodeLine, envelope), "//POSTCODE_MATCH/FIELDS");
        }

        public DataSet AddressGeocodeNI(string sAddress, GazopsEnvelope envelope, bool bFuzzyMatch)
        {
            return AsDataSet(AddressGeocodeNIAsXML(sAddress, envelope, bFuzzyMatch), "//GEOCODED_ADDRESS");
        }

        #endregion
    }

    /// <summary>Keeps drill-down candidate sets in memory when the caller hands the engine no CacheEngine.</summary>
    public class MemoryCacheEngine : CacheEngine
    {
        readonly Dictionary<string, DataSet> mSets = new Dictionary<string, DataSet>();
        int mNext;

        public override DataSet LoadDatasetFromCache(string casheID)
        {
            DataSet ds;
            lock (mSets) mSets.TryGetValue(casheID ?? "", out ds);
            return ds;
        }

        public override string SaveDatasetToCache(DataSet cacheDataSet)
        {
            lock (mSets)
            {
                if (mSets.Count >= 500) mSets.Clear();
                string id = "Q" + (++mNext);
                mSets[id] = cacheDataSet;
                return id;
            }
        }
    }
}
