/*
 * Answers locator requests (match, pick continuation, rectify, geocode and record fetch) by
 * calling a gazetteer service through the client passed to the constructor and turning its XML
 * replies into the host's result objects. Match, Rectify and Geocode start a drill-down query, and
 * HandleDrillDownResult reads the reply's OPERATION_RESULT to build the result. It fetches the
 * full record for an address match, follows a lone pick-list entry by itself, or caches a
 * multi-entry pick list that MatchNext later reloads by cache id. Service-level failures travel
 * back through the shared _CustomMessage field: entry points clear it, helpers set it and return
 * null or an empty table, and callers turn non-empty text into a CustomMessage result. The plugin
 * handler calls Init after the constructor, and Init hands the cache engine to the base class.
 */
#pragma warning disable 1591
using System;
using System.Globalization;
using System.Data;
using System.Xml;
using ZALLETIA.GazOps.Framework.GazopsCore;
using ZALLETIA.LocatorHub.Client;
using ZALLETIA.LocatorHub.Client.Configuration;
using ZALLETIA.LocatorHub.Kernal;
using ZALLETIA.LocatorHub.Kernal.Diagnostics;

namespace ZALLETIA.LocatorHub.Locator.GazOps
{
    /// <summary>
    /// Locator target that holds one gazetteer client and routes every query through the private
    /// helpers in the privates region. Because _CustomMessage is an instance field, the helpers and
    /// the public method that called them talk to each other through it.
    /// </summary>
    internal class DrillDownTarget : TargetLogic
    {
        /// <summary>
        /// Filled by Init by casting the plugin configuration. The cast throws InvalidCastException
        /// if the handler passes any other properties type.
        /// </summary>
        private GazOpsLocatorProperties _Config;
        /// <summary>
        /// Client used for every service call: drill-down queries, record and alias fetches,
        /// capability checks and direct geocodes.
        /// </summary>
        private GazopsClient _Gaz;
        /// <summary>
        /// Carries error text from HandleDrillDownResult and FetchRecordLookupTag back to the
        /// public method that called them. An empty string means no service-level failure was
        /// reported during the current request.
        /// </summary>
        private string _CustomMessage = "";    // always reset this to "" before doing a match!!

        /// <summary>
        /// Creates the drill down target. Init() is called by the plugin handler after the constructor.
        /// </summary>
        /// <param name="inGaz">Client used to query the gazetteer</param>
        public DrillDownTarget(GazopsClient inGaz)
        {
            // The client is stored as given. A null client fails on the first service call, not
            // here.
            _Gaz = inGaz;
        }

        #region Overrides

        /// <summary>
        /// Initialises the Target, called after the constructor by the plugin handler
        /// </summary>
        /// <param name="inConfiguration">Locator configuration</param>
        /// <param name="inCacheEngine">Object that can read/write to/from the cache</param>
        /// <param name="inLastTrace">Contains the last trace messages, you can push new instances of the diagnostics
        /// object to push information back to the request object</param>
        /// <param name="inCancel">An object than can be polled to tell when to cancel the current operation
        /// </param>
        public override void Init(PlugInProperties inConfiguration,
                                  ICacheProvider inCacheEngine,
                                  DiagnosticTrace inLastTrace,
                                  OperationCancelContext inCancel)
        {
            // Base initialisation runs first so the base class holds the cache engine, trace and
            // cancel context before this class reads its own configuration.
            base.Init(inConfiguration, inCacheEngine, inLastTrace, inCancel);
            _Config = (GazOpsLocatorProperties)inConfiguration;
        }

        #endregion

        #region mergeables
        /// <summary>
        /// Returns null whatever the query or fuzzy flag, so no mergeable geocode result is
        /// produced by this target.
        /// </summary>
        public override MergeableResult MergeableGeocode(string inQuery, bool inUseFuzzySearch)
        {
            return null;
        }


        /// <summary>
        /// Returns null for every input, as the other mergeable methods do.
        /// </summary>
        public override MergeableResult MergeableRectify(string inQuery, bool inUseFuzzySearch)
        {
            return null;
        }

        /// <summary>
        /// Returns null for every input. Pick continuation goes through Match and MatchNext
        /// instead.
        /// </summary>
        public override MergeableResult MergeableMatch(string inQuery, bool inUseFuzzySearch, string inPickedItem, string inCacheID, string inPresentationStyle)
        {
            return null;
        }
        #endregion
        /// <summary>
        /// Matches a query, or continues a drill down when an item has been picked
        /// </summary>
        /// <param name="inQuery"></param>
        /// <param name="inUseFuzzySearch"></param>
        /// <param name="inPickedItem"></param>
        /// <param name="inCacheID"></param>
        /// <returns></returns>
        public override MatchResult Match(string inQuery, bool inUseFuzzySearch, string inPickedItem, string inCacheID)
        {
            // A non-empty pick means the caller is answering a pick list returned earlier.
            // MatchNext rebuilds the query state from the cache entry named by inCacheID and does
            // not rerun the plain query.
            if (!String.IsNullOrEmpty(inPickedItem))
                return MatchNext(inQuery, inUseFuzzySearch, inPickedItem, inCacheID);
            else
            {
                _CustomMessage = ""; // reset custom message
                // A null result means HandleDrillDownResult met a service-level status and stored
                // its text in _CustomMessage.
                MatchResult temp = DoDrillDownQuery(inQuery, inUseFuzzySearch);
                if (temp == null)
                {
                    // Wrapping that text as a CustomMessage result means this first-query path
                    // never hands null back to the caller.
                    temp = new MatchResult();
                    temp.TypeOfResult = MatchResultCodes.CustomMessage;
                    temp.CustomMessage = _CustomMessage;
                    return temp;
                }
                return temp;
            }
        }

        /// <summary>
        /// Continues a drill-down from a cached pick list. inPickedItem must parse to a zero-based
        /// row index into the cached RESULTS table; a missing cache entry gives
        /// CachedQueryResultsTimedOut, and a non-number or out-of-range index gives NoMatchNoResult. inQuery
        /// and inUseFuzzySearch are ignored here in favour of the values saved in META.
        /// </summary>
        public override MatchResult MatchNext(string inQuery, bool inUseFuzzySearch, string inPickedItem, string inCacheID)
        {
            // Clearing here matters because MatchNext is called both from Match and directly by
            // the host.
            _CustomMessage = ""; // reset custom message
            // okay a drill down match requires the cache ID from the Drill down search
            // this has much more info
            MatchResult match = null;
            // The cached DataSet is the one built by HandleDrillDownResult's pick-list branch. Its
            // META table has one row of query state, and its RESULTS table has one row per offered
            // entry, in the order shown to the user.
            DataSet dataset = CurrentCacheProvider.OpenFromCache(inCacheID);
            if (dataset == null)
            {
                match = new MatchResult();
                match.TypeOfResult = MatchResultCodes.CachedQueryResultsTimedOut;
                return match;
            }
            int index = 0;
            // The pick is the list position as text. For example, "2" parses to 2, while "abc" or
            // an empty string fails and gives NoMatchNoResult.
            if (!Int32.TryParse(inPickedItem, out index))
            {
                match = new MatchResult();
                match.TypeOfResult = MatchResultCodes.NoMatchNoResult;
                return match;
            }
            // check for valid index
            if (index >= dataset.Tables["RESULTS"].Rows.Count || index < 0)
            {
                match = new MatchResult();
                match.TypeOfResult = MatchResultCodes.NoMatchNoResult;
                return match;
            }
            DataRow picked = dataset.Tables["RESULTS"].Rows[index];
            // Row 0 is the only row HandleDrillDownResult writes to META.
            DataRow meta = dataset.Tables["META"].Rows[0];
            XmlDocument dom = null;
            XmlDocument criteria = new XmlDocument();
            // PICK_CRITERIA holds the criteria built up by earlier automatic or user picks. It is
            // empty after the very first query, so a new root element is started in that case.
            if (!String.IsNullOrEmpty(meta["PICK_CRITERIA"].ToString()))
            {
                criteria.LoadXml(meta["PICK_CRITERIA"].ToString());
            }
            else
            {
                criteria.LoadXml("<PICKLIST_CRITERIA></PICKLIST_CRITERIA>");
            }
            // A final entry names one concrete address. Its IDENTITY is sent as the pick, with the
            // criteria gathered so far unchanged and the service's own cache id.
            if (Convert.ToBoolean(picked["ISFINAL"]))
            {
                dom = _Gaz.DrillDownAddressQuery(meta["QUERY"].ToString(), criteria.OuterXml, picked["IDENTITY"].ToString(), meta["GAZOPS_CACHE_ID"].ToString(), Convert.ToBoolean(meta["USE_FUZZY"]),null);
            }
            else
            {
                // A non-final entry narrows the search instead. One CRITERIA element, with FIELD
                // from IDENTITY_FIELD and VALUE from IDENTITY, is appended, and the query is
                // re-sent with an empty pick. After two such picks the root holds two CRITERIA
                // children, one per choice.
                XmlNode crit = criteria.CreateElement("CRITERIA");
                crit.AppendChild(criteria.CreateElement("FIELD"));
                crit.AppendChild(criteria.CreateElement("VALUE"));
                crit.SelectSingleNode("FIELD").InnerText = picked["IDENTITY_FIELD"].ToString();
                crit.SelectSingleNode("VALUE").InnerText = picked["IDENTITY"].ToString();
                criteria.DocumentElement.AppendChild(crit);
                dom = _Gaz.DrillDownAddressQuery(meta["QUERY"].ToString(), criteria.OuterXml, "", meta["GAZOPS_CACHE_ID"].ToString(), Convert.ToBoolean(meta["USE_FUZZY"]),null);
            }
            // The extended criteria are passed on as picksofar, so if the reply is another pick
            // list, its META row stores every choice made so far.
            match = HandleDrillDownResult(meta["QUERY"].ToString(), Convert.ToBoolean(meta["USE_FUZZY"]), dom,criteria.OuterXml);
            // Any stored text wins over the match. This covers a null match from a service status,
            // and also a NoMatchNoResult produced when FetchRecordLookupTag failed and set a
            // message.
            if (!String.IsNullOrEmpty(_CustomMessage))
            {
                match = new MatchResult();
                match.TypeOfResult = MatchResultCodes.CustomMessage;
                match.CustomMessage = _CustomMessage;
                return match;
            }
            return match;
        }


        /// <summary>
        /// Runs the same drill-down as Match and maps its outcome onto rectify codes.
        /// A pick list is reported as NoMatchTooVague, and a cache timeout becomes a custom message.
        /// </summary>
        public override RectifyResult Rectify(string inQuery, bool inUseFuzzySearch)
        {
            _CustomMessage = ""; // reset custom message
            RectifyResult result = null;
            MatchResult match = DoDrillDownQuery(inQuery, inUseFuzzySearch);
            // The check comes before the switch because match is null whenever
            // HandleDrillDownResult stored a message rather than building a result.
            if (!String.IsNullOrEmpty(_CustomMessage))
            {
                result = new RectifyResult();
                result.TypeOfResult = RectifyResultCodes.CustomMessage;
                result.CustomMessage = _CustomMessage;
                return result;
            }
            result = new RectifyResult();
            // Match codes are mapped one to one where a rectify code exists. A pick list with
            // several entries is reported as too vague rather than offered for picking.
            switch (match.TypeOfResult)
            {
                case MatchResultCodes.PickList:
                case MatchResultCodes.NoMatchTooVague:
                    result.TypeOfResult = RectifyResultCodes.NoMatchTooVague;
                    break;
                case MatchResultCodes.NoMatchNoResult:
                    result.TypeOfResult = RectifyResultCodes.NoMatchNoResult;
                    break;
                case MatchResultCodes.SingleMatch:
                    result.TypeOfResult = RectifyResultCodes.SingleMatch;
                    // On a single match the fetched record and its GAZOPS_SCORE value are copied
                    // over as the rectified record and score.
                    result.MatchedRecord = match.MatchedRecord;
                    result.RectifyRecordScore = match.MatchedRecordScore;
                    break;
                case MatchResultCodes.Error:
                    result.TypeOfResult = RectifyResultCodes.Error;
                    break;
                case MatchResultCodes.CachedQueryResultsTimedOut:
                    result.TypeOfResult = RectifyResultCodes.CustomMessage;
                    // A timeout code is reported as a custom message with fixed text.
                    result.CustomMessage = " Internal Error. Cache Timed Out.";
                    break;
                case MatchResultCodes.CustomMessage:
                    result.TypeOfResult = RectifyResultCodes.CustomMessage;
                    result.CustomMessage = match.CustomMessage;
                    break;
                case MatchResultCodes.NotLicencedError:
                    result.TypeOfResult = RectifyResultCodes.NotLicencedError;
                    break;
                // The two too-many codes and any unlisted code return the new result without
                // setting TypeOfResult in this method.
                case MatchResultCodes.TooManyItemResults:
                    break;
                case MatchResultCodes.TooManyRecordResults:
                    break;
                default:
                    break;
            }
            return result;
        }

        /// <summary>
        /// Tries the service's direct geocode operation first. If that is not offered, it runs the
        /// drill-down and maps its match codes to geocode codes, in the same way as Rectify.
        /// </summary>
        public override GeocodeResult Geocode(string inQuery, bool inUseFuzzySearch)
        {
            _CustomMessage = ""; // reset custom message
            GeocodeResult result = null;
            // TryGeocode returns null only when the driver does not offer addressNIgeocode or
            // reports it as false. Every other outcome, including NoMatchNoResult, is returned as
            // is, and the drill-down is skipped.
            result = TryGeocode(inQuery,inUseFuzzySearch);
            if (result != null)
            {
                return result;
            }
            MatchResult match = DoDrillDownQuery(inQuery, inUseFuzzySearch); ;
            // As in Rectify, stored text takes priority, and in that case match may be null.
            if (!String.IsNullOrEmpty(_CustomMessage))
            {
                result = new GeocodeResult();
                result.TypeOfResult = GeoCodeResultCodes.CustomMessage;
                result.CustomMessage = _CustomMessage;
                return result;
            }
            result = new GeocodeResult();
            switch (match.TypeOfResult)
            {
                // Several pick entries cannot yield one location, so they count as too vague.
                case MatchResultCodes.PickList:
                case MatchResultCodes.NoMatchTooVague:
                    result.TypeOfResult = GeoCodeResultCodes.NoMatchTooVague;
                    break;
                case MatchResultCodes.NoMatchNoResult:
                    result.TypeOfResult = GeoCodeResultCodes.NoMatchNoResult;
                    break;
                case MatchResultCodes.SingleMatch:
                    // A matched record carries its point under LOCATOR_POINT; FetchRecordLookupTag
                    // stores DBNull there when the easting or northing is missing, and there is
                    // then no location to return.
                    result.TypeOfResult = match.MatchedRecord["LOCATOR_POINT"] is Point ? GeoCodeResultCodes.GeocodeSuccessful : GeoCodeResultCodes.NoMatchNoResult;
                    // The as cast yields null for DBNull, matching the NoMatchNoResult code chosen
                    // above. The score is copied either way.
                    result.GeocodedLocation = match.MatchedRecord["LOCATOR_POINT"] as Point;
                    result.GeocodedRecordScore = match.MatchedRecordScore;
                    break;
                case MatchResultCodes.Error:
                    result.TypeOfResult = GeoCodeResultCodes.Error;
                    break;
                case MatchResultCodes.CachedQueryResultsTimedOut:
                    result.TypeOfResult = GeoCodeResultCodes.CustomMessage;
                    // Same fixed timeout text as Rectify uses.
                    result.CustomMessage = " Internal Error. Cache Timed Out.";
                    break;
                case MatchResultCodes.CustomMessage:
                    result.TypeOfResult = GeoCodeResultCodes.CustomMessage;
                    result.CustomMessage = match.CustomMessage;
                    break;
                case MatchResultCodes.NotLicencedError:
                    result.TypeOfResult = GeoCodeResultCodes.NotLicencedError;
                    break;
                case MatchResultCodes.TooManyItemResults:
                    break;
                case MatchResultCodes.TooManyRecordResults:
                    break;
                default:
                    break;
            }
            return result;
        }

        /// <summary>
        /// Only LocatorId and LocatorFamilyId identifiers are looked up; any other type ends in
        /// GeneralErrorResult. One row is returned as a single record, several as a table, and none
        /// as GeneralErrorResult.
        /// </summary>
        public override FetchRecordResult FetchRecord(string inRecordId, RecordIdentifierType inRecordIdType)
        {
            _CustomMessage = ""; // reset custom message
            DataTable inDt = null;
            // Any other identifier type skips the lookup and leaves inDt null, which gives
            // GeneralErrorResult.
            if (inRecordIdType == RecordIdentifierType.LocatorId || inRecordIdType == RecordIdentifierType.LocatorFamilyId)
            {
                inDt = FetchRecordLookupTag(inRecordId, inRecordIdType);
            }


            FetchRecordResult outResult;
            // A null table can only come from the type check above in this method, because
            // FetchRecordLookupTag returns a table on every path shown.
            if (inDt == null)
            {
                //Error
                outResult = new FetchRecordResult();
                outResult.TypeOfResult = FetchRecordResultCodes.GeneralErrorResult;
                return outResult;
            }
            // FetchRecordLookupTag returns an empty table on service failures, so those fall
            // through to GeneralErrorResult at the end. Any _CustomMessage it set is not read by
            // this method.
            if (inDt.Rows.Count == 1)
            {
                //Record
                outResult = new FetchRecordResult();
                outResult.TableData = ConvertDataTableToResultTable(inDt);
                outResult.TypeOfResult = FetchRecordResultCodes.SingleRecord;
                return outResult;
            }
            // Several elements or DATATABLE rows in the reply give ManyRecords with all rows
            // converted.
            if (inDt.Rows.Count > 1)
            {
                outResult = new FetchRecordResult();
                outResult.TableData = ConvertDataTableToResultTable(inDt);
                outResult.TypeOfResult = FetchRecordResultCodes.ManyRecords;
                return outResult;
            }
            // Reached for an empty table, which includes No Match Found and every service-level
            // failure.
            outResult = new FetchRecordResult();
            outResult.TypeOfResult = FetchRecordResultCodes.GeneralErrorResult;
            return outResult;
        }

        #region privates
        /// <summary>
        /// Starting query: no criteria, no pick and no service cache id, so picksofar is empty and
        /// HandleDrillDownResult starts a fresh criteria list if it needs one.
        /// </summary>
        private MatchResult DoDrillDownQuery(string inQuery, bool inIsFuzzy)
        {
            XmlDocument _Result = null;
            _Result = _Gaz.DrillDownAddressQuery(inQuery, "", "", "", inIsFuzzy,null);
            return HandleDrillDownResult(inQuery, inIsFuzzy, _Result,"");

        }

        /// <summary>
        /// Turns one drill-down reply into a MatchResult, recursing while the service returns
        /// exactly one pick entry. A lone final entry is re-queried with its identity as the pick
        /// and empty criteria. A lone non-final entry is re-queried with one more criterion.
        /// Service-level statuses set _CustomMessage and return null.
        /// </summary>
        private MatchResult HandleDrillDownResult(string inQuery, bool inIsFuzzy, XmlDocument dom,string picksofar)
        {
            MatchResult result = new MatchResult();
            // The reply must contain OPERATION_RESULT, otherwise reading InnerText throws. Status
            // strings are compared exactly, so "success" must be lower case and "Success" falls to
            // the default branch.
            switch (dom.SelectSingleNode("//OPERATION_RESULT").InnerText)
            {
                case "Invalid Security Token":
                    _CustomMessage = "Invalid Security Token. Please check Security Settings";
                    return null;
                case "Not Subscribed":
                    _CustomMessage = "Not Subscribed";
                    return null;
                case "Insufficient Clicks":
                    _CustomMessage = "Insufficient Clicks";
                    return null;
                case "Unsupported Operation":
                    _CustomMessage = "Unsupported";
                    return null;
                case "Custom Message":
                    // The service's own text is passed through unchanged as the message.
                    _CustomMessage = dom.SelectSingleNode("//CUSTOM_MESSAGE").InnerText;
                    return null;
                case "No Match Found":
                    // A GAZOPS_VAGUE element anywhere in the reply separates "too vague" from
                    // "nothing found".
                    if (dom.SelectNodes("//GAZOPS_VAGUE").Count > 0)
                    {
                        result.TypeOfResult = MatchResultCodes.NoMatchTooVague;
                        return result;
                    }
                    else
                    {
                        result.TypeOfResult = MatchResultCodes.NoMatchNoResult;
                        return result;
                    }
                case "success":
                    if (dom.SelectSingleNode("//ADDRESS_MATCH") != null)
                    {
                        //The Drill down was successful
                        DataTable fetched = FetchRecordLookupTag(dom.SelectSingleNode("//ADDRESS_MATCH/F[N='GAZOPS_ALIAS_ID']/V").InnerText, RecordIdentifierType.LocatorFamilyId);
                        // Zero rows means the fetch found nothing or failed. In the failure case
                        // _CustomMessage is already set, and the callers check it after this
                        // returns.
                        if (fetched.Rows.Count == 0)
                        {
                            //serious issue
                            result.TypeOfResult = MatchResultCodes.NoMatchNoResult;
                            return result;
                        }
                        result.TypeOfResult = MatchResultCodes.SingleMatch;
                        // The score is parsed with the invariant culture, so "87.5" reads as 87.5
                        // whatever the server locale is.
                        result.MatchedRecordScore = Convert.ToDouble(dom.SelectSingleNode("//ADDRESS_MATCH/F[N='GAZOPS_SCORE']/V").InnerText, CultureInfo.InvariantCulture);
                        // Only the first fetched row becomes the matched record.
                        result.MatchedRecord = ConvertDataRowToMatchedRecord(fetched.Rows[0]);
                        return result;

                    }
                    else if (dom.SelectNodes("//PICK_LIST_ENTRY").Count == 1)
                    {
                        // Do we already know this is final?
                        if (Convert.ToBoolean(dom.SelectSingleNode("//PICK_LIST_ENTRY/FINAL").InnerText))
                        {
                            // yes we do so cache with 1 option
                            return HandleDrillDownResult(inQuery, inIsFuzzy, _Gaz.DrillDownAddressQuery(inQuery, "", dom.SelectSingleNode("//PICK_LIST_ENTRY/IDENTITY").InnerText, dom.SelectSingleNode("//CACHE_ID").InnerText, inIsFuzzy, null),"");
                        }
                        else
                        {
                            // nope, we don't so auto select the only available choice
                            // first build up the criteria elements

                            
                            XmlDocument criteria = new XmlDocument();
                            // Criteria start from picksofar, so chained automatic selections add
                            // up. Each recursive call receives the criteria extended by the step
                            // before it.
                            if (!String.IsNullOrEmpty(picksofar))
                            {
                                criteria.LoadXml(picksofar);
                            }
                            else
                            {
                                criteria.LoadXml("<PICKLIST_CRITERIA></PICKLIST_CRITERIA>");
                            }
                            XmlNode crit = criteria.CreateElement("CRITERIA");
                            crit.AppendChild(criteria.CreateElement("FIELD"));
                            crit.AppendChild(criteria.CreateElement("VALUE"));
                            // The entry's CRITERIA_FIELD and IDENTITY become the new FIELD and
                            // VALUE, using the same shape MatchNext builds from a cached row.
                            crit.SelectSingleNode("FIELD").InnerText = dom.SelectSingleNode("//PICK_LIST_ENTRY/CRITERIA_FIELD").InnerText;
                            crit.SelectSingleNode("VALUE").InnerText = dom.SelectSingleNode("//PICK_LIST_ENTRY/IDENTITY").InnerText;
                            criteria.DocumentElement.AppendChild(crit);
                            // The service cache id from this reply is sent back so the service can
                            // continue the same search.
                            return HandleDrillDownResult(inQuery, inIsFuzzy, _Gaz.DrillDownAddressQuery(inQuery, criteria.OuterXml, "", dom.SelectSingleNode("//CACHE_ID").InnerText, inIsFuzzy, null),criteria.OuterXml);
                        }
                    }
                    else
                    {
                        // Reached for two or more entries, and also for a successful reply with no
                        // ADDRESS_MATCH and no entries. That case yields an empty pick list that
                        // is still cached.
                        result.TypeOfResult = MatchResultCodes.PickList;
                        result.PickListItems = new PickItemCollection();
                        // Table and column names here must match what MatchNext reads: META with
                        // GAZOPS_CACHE_ID, PICK_CRITERIA, QUERY and USE_FUZZY, and RESULTS with
                        // IDENTITY, IDENTITY_FIELD and ISFINAL.
                        DataSet operationSettings = new DataSet();
                        DataTable meta = new DataTable();
                        meta.Columns.Add("GAZOPS_CACHE_ID", typeof(string));
                        meta.Columns.Add("PICK_CRITERIA", typeof(string));
                        meta.Columns.Add("QUERY", typeof(string));
                        meta.Columns.Add("USE_FUZZY", typeof(bool));
                        meta.TableName = "META";
                        operationSettings.Tables.Add(meta);
                        DataRow metaloaded = meta.NewRow();
                        metaloaded["GAZOPS_CACHE_ID"] = dom.SelectSingleNode("//CACHE_ID").InnerText;
                        // The criteria gathered so far are empty on a first query. MatchNext adds
                        // the user's choice to them when the pick returns.
                        metaloaded["PICK_CRITERIA"] = picksofar;
                        metaloaded["QUERY"] = inQuery;
                        metaloaded["USE_FUZZY"] = inIsFuzzy;
                        meta.Rows.Add(metaloaded);
                        DataTable fetchedrecords = new DataTable();
                        fetchedrecords.TableName = "RESULTS";
                        fetchedrecords.Columns.Add("IDENTITY", typeof(string));
                        fetchedrecords.Columns.Add("IDENTITY_FIELD", typeof(string));
                        fetchedrecords.Columns.Add("ISFINAL", typeof(bool));
                        // The counter gives each PickItem the same number as its RESULTS row.
                        // MatchNext parses that number back from inPickedItem, so the third entry
                        // is item 2 and row 2.
                        int counter = 0;
                        foreach (XmlNode candidate in dom.SelectNodes("//PICK_LIST_ENTRY"))
                        {

                            // SCORE is parsed with the invariant culture. The last argument is the
                            // negation of FINAL, so it is true for entries that lead to a further
                            // list.
                            PickItem item = new PickItem(Convert.ToDouble(candidate.SelectSingleNode("SCORE").InnerText, CultureInfo.InvariantCulture),
                                                         candidate.SelectSingleNode("DESCRIPTION").InnerText,
                                                         counter,
                                                         (!Convert.ToBoolean(candidate.SelectSingleNode("FINAL").InnerText)));
                            metaloaded = fetchedrecords.NewRow();
                            metaloaded["IDENTITY"] = candidate.SelectSingleNode("IDENTITY").InnerText;
                            metaloaded["IDENTITY_FIELD"] = candidate.SelectSingleNode("CRITERIA_FIELD").InnerText;
                            metaloaded["ISFINAL"] = Convert.ToBoolean(candidate.SelectSingleNode("FINAL").InnerText);
                            fetchedrecords.Rows.Add(metaloaded);
                            result.PickListItems.Add(item);
                            counter++;
                        }
                        operationSettings.Tables.Add(fetchedrecords);
                        // The returned cache id is the key the caller must send back with a pick
                        // for MatchNext to continue.
                        result.CacheIdentifier = CurrentCacheProvider.SaveToCache(operationSettings);
                        return result;
                    }
                default:
                    // Any status not listed above is treated like No Match Found.
                    if (dom.SelectNodes("//GAZOPS_VAGUE").Count > 0)
                    {
                        result.TypeOfResult = MatchResultCodes.NoMatchTooVague;
                        return result;
                    }
                    else
                    {
                        result.TypeOfResult = MatchResultCodes.NoMatchNoResult;
                        return result;
                    }
            }
        }

        /// <summary>
        /// Fetches one or more records and shapes them into a locator table. A LocatorFamilyId uses
        /// the service record fetch and reads FETCHED_RECORD elements, while any other type uses
        /// the alias fetch and reads ADDRESS_ALIAS. On every non-success status it returns the
        /// empty default table, setting _CustomMessage for the service-level ones.
        /// </summary>
        private DataTable FetchRecordLookupTag(string inRecordId, RecordIdentifierType inRecordIdType)
        {
            XmlDocument _Result = null;
            string pathSecondPart = "";
            if (inRecordIdType == RecordIdentifierType.LocatorFamilyId)
            {
                _Result = _Gaz.FetchRecord(eGazopsOperationTypes.eGazopsAddress, inRecordId, null);
                pathSecondPart = "//FETCHED_RECORD";
            }
            else
            {
                _Result = _Gaz.FetchAddressAlias(inRecordId, null);
                pathSecondPart = "//ADDRESS_ALIAS";
            }
            // The rows below write LOCATOR_ID, LOCATOR_FAMILY_ID, LOCATOR_DESCRIPTION,
            // LOCATOR_POINT and LOCATOR_ENVELOPE without adding those columns, so they are
            // expected to come from this default table.
            DataTable tempResult = DefaultLocatorTable();


            // -1 marks a coordinate that was not read from the reply.
            double MinX = -1;
            double MinY = -1;
            double MaxX = -1;
            double MaxY = -1;
            double Eastings = -1;
            double Northings = -1;
            switch (_Result.SelectSingleNode("//OPERATION_RESULT").InnerText)
            {
                case "success":
                    // a record returned as a table is handled separately
                    if (_Result.SelectSingleNode("//FETCHED_RECORD/DATATABLE") != null)
                    {
                        return SpecialFetchRecord(_Result);
                    }
                    break;
                case "Invalid Security Token":
                    _CustomMessage = "Invalid Security Token. Please check Security Settings";
                    return tempResult;
                case "Not Subscribed":
                    _CustomMessage = "Not Subscribed";
                    return tempResult;
                case "Insufficient Clicks":
                    _CustomMessage = "Insufficient Clicks";
                    return tempResult;
                case "Unsupported Operation":
                    _CustomMessage = "Unsupported";
                    return tempResult;
                case "Custom Message":
                    _CustomMessage = _Result.SelectSingleNode("//CUSTOM_MESSAGE").InnerText;
                    return tempResult;
                case "No Match Found":
                    return tempResult;
                default:
                    return tempResult;
            }

            // The first element's fields add a string column for each extra name. The names listed
            // are skipped in this pass, but in the row pass below POSTCODE has no case of its own,
            // so it still gets a column there.
            foreach (XmlNode node in _Result.SelectNodes(pathSecondPart + "[1]/F"))
            {
                switch (node.SelectSingleNode("N").InnerText)
                {
                    case "GAZOPS_EASTING":
                    case "POSTCODE":
                    case "GAZOPS_NORTHING":
                    case "GAZOPS_MINX":
                    case "GAZOPS_MAXX":
                    case "GAZOPS_MINY":
                    case "GAZOPS_MAXY":
                    case "GAZOPS_SCORE":
                    case "GAZOPS_DESCRIPTION":
                    case "GAZOPS_UNIQUE_ID":
                    case "GAZOPS_ALIAS_ID":
                    case "GAZOPS_FORMATTED_ADDRESS":
                        break;
                    default:
                        if (!tempResult.Columns.Contains(node.SelectSingleNode("N").InnerText))
                        {
                            tempResult.Columns.Add(node.SelectSingleNode("N").InnerText, typeof(string));
                        }
                        break;
                }
            }

            // Each matching element becomes one row. The coordinates are reset per element so one
            // element's values never leak into the next.
            foreach (XmlNode element in _Result.SelectNodes(pathSecondPart))
            {
                DataRow row = tempResult.NewRow();
                MinX = -1;
                MinY = -1;
                MaxX = -1;
                MaxY = -1;
                Eastings = -1;
                Northings = -1;
                foreach (XmlNode node in element.SelectNodes("F"))
                {
                    switch (node.SelectSingleNode("N").InnerText)
                    {
                        case "GAZOPS_ALIAS_ID":
                            row["LOCATOR_ID"] = node.SelectSingleNode("V").InnerText;
                            break;
                        // The score is not stored in the record.
                        case "GAZOPS_SCORE":
                            break;
                        case "GAZOPS_UNIQUE_ID":
                            row["LOCATOR_FAMILY_ID"] = node.SelectSingleNode("V").InnerText;
                            break;
                        case "GAZOPS_DESCRIPTION":
                            row["LOCATOR_DESCRIPTION"] = node.SelectSingleNode("V").InnerText;
                            break;
                        // Address lines are joined with "|LOCATOR_SEPARATOR|", so lines "Line A"
                        // and "Line B" become "Line A|LOCATOR_SEPARATOR|Line B". This overwrites
                        // any GAZOPS_DESCRIPTION already written, and the later field in the reply
                        // wins.
                        case "GAZOPS_FORMATTED_ADDRESS":
                            string tempInsert = "";
                            foreach (XmlNode addline in node.SelectNodes("V/ADDLINE"))
                            {
                                if (!String.IsNullOrEmpty(tempInsert))
                                    tempInsert += "|LOCATOR_SEPARATOR|";
                                tempInsert += addline.InnerText;
                            }
                            row["LOCATOR_DESCRIPTION"] = tempInsert;
                            break;
                        case "GAZOPS_MINX":
                            // Text that does not parse is ignored and leaves the value at -1, so
                            // that coordinate counts as missing.
                            try { MinX = Convert.ToDouble(node.SelectSingleNode("V").InnerText, CultureInfo.InvariantCulture); }
                            catch (Exception) { }
                            break;
                        case "GAZOPS_MAXX":
                            try { MaxX = Convert.ToDouble(node.SelectSingleNode("V").InnerText, CultureInfo.InvariantCulture); }
                            catch (Exception) { }
                            break;
                        case "GAZOPS_MINY":
                            try { MinY = Convert.ToDouble(node.SelectSingleNode("V").InnerText, CultureInfo.InvariantCulture); }
                            catch (Exception) { }
                            break;
                        case "GAZOPS_MAXY":
                            try { MaxY = Convert.ToDouble(node.SelectSingleNode("V").InnerText, CultureInfo.InvariantCulture); }
                            catch (Exception) { }
                            break;
                        case "GAZOPS_EASTING":
                            try { Eastings = Convert.ToDouble(node.SelectSingleNode("V").InnerText, CultureInfo.InvariantCulture); }
                            catch (Exception) { }
                            break;
                        case "GAZOPS_NORTHING":
                            try { Northings = Convert.ToDouble(node.SelectSingleNode("V").InnerText, CultureInfo.InvariantCulture); }
                            catch (Exception) { }
                            break;
                        default:
                            if (!tempResult.Columns.Contains(node.SelectSingleNode("N").InnerText))
                            {
                                tempResult.Columns.Add(node.SelectSingleNode("N").InnerText, typeof(string));
                            }
                            // A tp attribute marks embedded XML, so the inner markup is kept as a
                            // string. Without the attribute, only the text content is stored.
                            if (node.SelectSingleNode("V").Attributes.GetNamedItem("tp") == null)
                            {
                                row[node.SelectSingleNode("N").InnerText] = node.SelectSingleNode("V").InnerText;
                            }
                            else
                            {
                                // it's embedded xml
                                row[node.SelectSingleNode("N").InnerText] = node.SelectSingleNode("V").InnerXml;
                            }

                            //One of our extra attributes
                            break;

                    }

                }
                // A point needs both easting and northing, and the envelope then defaults to a
                // zero-size box at that point. If either is missing, both columns are DBNull, and
                // Geocode treats the record as having no location.
                if (Eastings != -1 && Northings != -1)
                {
                    row["LOCATOR_POINT"] = MakePoint(Eastings, Northings);
                    row["LOCATOR_ENVELOPE"] = MakeEnvelope(Eastings, Northings, Eastings, Northings);
                }
                else
                {
                    row["LOCATOR_POINT"] = DBNull.Value;
                    row["LOCATOR_ENVELOPE"] = DBNull.Value;
                }
                // A full set of bounds replaces the point envelope, even when the point itself is
                // DBNull.
                if (MinX != -1 && MaxX != -1 && MinY != -1 && MaxY != -1)
                    row["LOCATOR_ENVELOPE"] = MakeEnvelope(MinX, MinY, MaxX, MaxY);
                tempResult.Rows.Add(row);
            }
            return tempResult;
        }

        /// <summary>
        /// Copies each DATATABLE ROW into a table of string columns. Columns come from the first
        /// row's field names, plus any new names met in later rows, and a field missing from a row
        /// leaves DBNull in that cell.
        /// </summary>
        private DataTable SpecialFetchRecord(XmlDocument dom)
        {

            DataTable tempResult = new DataTable();
            foreach (XmlNode node in dom.SelectNodes("//FETCHED_RECORD/DATATABLE/ROW[1]/F"))
            {
                if (!tempResult.Columns.Contains(node.SelectSingleNode("N").InnerText))
                {
                    tempResult.Columns.Add(node.SelectSingleNode("N").InnerText, typeof(string));
                }
            }

            foreach (XmlNode element in dom.SelectNodes("//FETCHED_RECORD/DATATABLE/ROW"))
            {
                DataRow row = tempResult.NewRow();
                foreach (XmlNode node in element.SelectNodes("F"))
                {
                    if (!tempResult.Columns.Contains(node.SelectSingleNode("N").InnerText))
                    {
                        tempResult.Columns.Add(node.SelectSingleNode("N").InnerText, typeof(string));
                    }
                    // Same tp rule as in FetchRecordLookupTag: embedded XML is kept as markup,
                    // otherwise the text content is stored.
                    if (node.SelectSingleNode("V").Attributes.GetNamedItem("tp") == null)
                    {
                        row[node.SelectSingleNode("N").InnerText] = node.SelectSingleNode("V").InnerText;
                    }
                    else
                    {
                        // it's embedded xml
                        row[node.SelectSingleNode("N").InnerText] = node.SelectSingleNode("V").InnerXml;
                    }

                    //One of our extra attributes
                }
                tempResult.Rows.Add(row);
            }
            return tempResult;
        }

        /// <summary>
        /// Asks the driver for its capabilities on every call. It only tries the direct geocode
        /// when addressNIgeocode is present and its text converts to true, and returns null
        /// otherwise so that Geocode falls back to the drill-down.
        /// </summary>
        private GeocodeResult TryGeocode(string inQuery, bool bUseFuzzy)
        {
            GeocodeResult result = null;
            XmlDocument document = _Gaz.DriverCapabilities();
            if (document.SelectSingleNode("//OPERATION[@type='addressNIgeocode']") != null)
            {
                // The capability text must be a boolean string such as "True" or "false". Any
                // other text makes Convert.ToBoolean throw a FormatException.
                if (Convert.ToBoolean(document.SelectSingleNode("//OPERATION[@type='addressNIgeocode']").InnerText))
                {
                    document = _Gaz.AddressGeoCodeNI(inQuery, null, bUseFuzzy);
                    switch (document.SelectSingleNode("//OPERATION_RESULT").InnerText)
                    {
                        case "success":
                            result = new GeocodeResult();
                            // The reply's score is not read, so a successful direct geocode always
                            // reports 100.
                            result.GeocodedRecordScore = 100;
                            result.TypeOfResult = GeoCodeResultCodes.GeocodeSuccessful;
                            // Easting and northing are parsed with the invariant culture before
                            // being made into a point.
                            result.GeocodedLocation = (Point)MakePoint(Convert.ToDouble(document.SelectSingleNode("//GAZOPS_EASTING").InnerText, CultureInfo.InvariantCulture), Convert.ToDouble(document.SelectSingleNode("//GAZOPS_NORTHING").InnerText, CultureInfo.InvariantCulture));
                            return result;
                        case "Invalid Security Token":
                            result = new GeocodeResult();
                            result.TypeOfResult = GeoCodeResultCodes.CustomMessage;
                            result.CustomMessage = "Invalid Security Token. Please check Security Settings";
                            return result;

                        case "Not Subscribed":
                            result = new GeocodeResult();
                            result.TypeOfResult = GeoCodeResultCodes.CustomMessage;
                            result.CustomMessage = "Not Subscribed";
                            return result;

                        case "Insufficient Clicks":
                            result = new GeocodeResult();
                            result.TypeOfResult = GeoCodeResultCodes.CustomMessage;
                            result.CustomMessage = "Insufficient Clicks";
                            return result;
                        case "Unsupported Operation":
                            result = new GeocodeResult();
                            result.TypeOfResult = GeoCodeResultCodes.CustomMessage;
                            result.CustomMessage = "Unsupported";
                            return result;
                        case "Custom Message":
                            result = new GeocodeResult();
                            result.TypeOfResult = GeoCodeResultCodes.CustomMessage;
                            result.CustomMessage = document.SelectSingleNode("//CUSTOM_MESSAGE").InnerText;
                            return result;

                        case "No Match Found":
                            result = new GeocodeResult();
                            result.TypeOfResult = GeoCodeResultCodes.NoMatchNoResult;
                            return result;
                        // Unknown statuses return a result rather than null, so Geocode does not
                        // fall back to the drill-down after them.
                        default:
                            result = new GeocodeResult();
                            result.TypeOfResult = GeoCodeResultCodes.NoMatchNoResult;
                            return result;
                    }
                    
                }
                else
                    return null;
            }
            else
                return null;
        }
        #endregion
    }

}
