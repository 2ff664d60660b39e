using System;
using System.Collections.Generic;
using ZALLETIA.LocatorHub.Kernal;
using ZALLETIA.LocatorHub.Client;
using System.Globalization;
using System.Data;
using System.Xml;
using ZALLETIA.LocatorHub.Kernal.Diagnostics;
using ZALLETIA.LocatorHub.Client.Configuration;
using ZALLETIA.GazOps.Framework.GazopsCore;


namespace ZALLETIA.LocatorHub.Locator.GazOps
{
    internal class StreetPlaceTarget : TargetLogic
    {
        // Locator specific configuration
        private GazOpsLocatorProperties _Config;

        // Concrete Gazops object reference
        ZALLETIA.GazOps.Framework.GazopsCore.GazopsClient _Gaz = null;
        internal bool _IsPlace = false;

        // Custom message property
        private string _CustomMessage = "";


        public StreetPlaceTarget(GazopsClient inGaz, bool inIsPlaceName)
        {
            _Gaz = inGaz;
            _IsPlace = inIsPlaceName;
        }

        public override void Init(PlugInProperties inConfiguration, ICacheProvider inCacheEngine, DiagnosticTrace inLastTrace, OperationCancelContext inCancel)
        {
            base.Init(inConfiguration, inCacheEngine, inLastTrace, inCancel);

            // cast the configuration
            this._Config = (GazOpsLocatorProperties)inConfiguration;
        }

        public override MatchResult Match(string inQuery, bool inUseFuzzySearch, string inPickedItem, string inCacheID)
        {
            // Initialise custom message.
            _CustomMessage = "";
            // If there is a picked item then this is a next match, so perform an alternative action.
            if (!string.IsNullOrEmpty(inPickedItem))
                return MatchNext(inQuery, inUseFuzzySearch, inPickedItem, inCacheID);


            // New Match. Lookup records.
            DataTable tmp = LookupTag(inQuery, inUseFuzzySearch);

            // Check for any custom messages. If so display them and exit.
            if (!string.IsNullOrEmpty(_CustomMessage))
            {
                MatchResult TempMatch = new MatchResult();
                TempMatch.TypeOfResult = MatchResultCodes.CustomMessage;
                TempMatch.CustomMessage = _CustomMessage;
                return TempMatch;
            }
            // Create a match result
            // Null table means no match results. LocatorBad
            else if (tmp == null)
            {
                MatchResult rtn = new MatchResult();
                rtn.TypeOfResult = MatchResultCodes.NoMatchNoResult;
                return rtn;
            }
            // Single table row means its a locator or LocatorBad record.
            else if (tmp.Rows.Count == 1)
            {
                // The match result is a single Locator record.
                MatchResult r = new MatchResult();
                r.TypeOfResult = MatchResultCodes.SingleMatch;
                // Scores come from the lookup row, not the fetched record, because the fetch skips
                // GAZOPS_SCORE.
                r.MatchedRecordScore = Convert.ToDouble(tmp.Rows[0]["GAZOPS_SCORE"]);
                // A fetch that finds no record gives no result, or the message the fetch raised.
                FetchRecordResult fetched = FetchRecord(tmp.Rows[0]["LOCATOR_ID"].ToString(), RecordIdentifierType.LocatorId);
                if (fetched.TableData == null)
                {
                    r.TypeOfResult = string.IsNullOrEmpty(_CustomMessage) ? MatchResultCodes.NoMatchNoResult : MatchResultCodes.CustomMessage;
                    r.CustomMessage = _CustomMessage;
                }
                else
                    r.MatchedRecord = ConvertDataTableToMatchedRecord(fetched.TableData.ToDataTable());
                return r;
            }
            // Multiple Locator/LocatorBas records
            else if (tmp.Rows.Count > 1)
            {
                // Create match result
                MatchResult rtn = new MatchResult();
                rtn.TypeOfResult = MatchResultCodes.PickList;
                PickItemCollection tmpPicks = new PickItemCollection();
                int i = 0;
                foreach (DataRow r in tmp.Rows)
                {
                    // The pick value is the row's position in tmp, so MatchNext can turn the
                    // picked string straight back into a row index of the cached table.
                    tmpPicks.Add(new PickItem(Convert.ToDouble(r["GAZOPS_SCORE"]), r["LOCATOR_DESCRIPTION"].ToString(), i, false));
                    i++;
                }
                // Build dataset for Next action, remove envelopes and points columns
                DataSet ds = new DataSet();
                // The pick list rows carry only ids, descriptions and scores, so the point and
                // envelope columns are dropped before caching; MatchNext reads just GAZOPS_SCORE
                // and LOCATOR_ID back from the cached table.
                tmp.Columns.Remove("LOCATOR_ENVELOPE");
                tmp.Columns.Remove("LOCATOR_POINT");
                ds.Tables.Add(tmp);
                // The cache id is handed back to the caller and comes back as inCacheID on the
                // next pick.
                rtn.CacheIdentifier = CurrentCacheProvider.SaveToCache(ds);
                rtn.PickListItems = tmpPicks;
                return rtn;
            }
            else
            {
                // Points match but failed due or something changed since query was performed
                MatchResult rtn = new MatchResult();
                rtn.TypeOfResult = MatchResultCodes.NoMatchNoResult;
                return rtn;
            }
        }

        public override MatchResult MatchNext(string inQuery, bool inUseFuzzySearch, string inPickedItem, string inCacheID)
        {
            // Initialise custom message.
            _CustomMessage = "";

            // Get the dataset from the cache
            MatchResult MyMatch = null;
            DataSet ds = CurrentCacheProvider.OpenFromCache(inCacheID);
            // retrieve match selected from cache
            if (ds == null)
            {
                MyMatch = new MatchResult();
                // A missing cached dataset means the pick list has expired or been removed since
                // the first match.
                MyMatch.TypeOfResult = MatchResultCodes.CachedQueryResultsTimedOut;
                return MyMatch;
            }

            // the picked item is the row index selection value from the user as handled by our basic implementation

            // Convert pick result from string to numeric row index.
            int rowpick = 0;
            if (!int.TryParse(inPickedItem, out rowpick))
            {
                // cannot convert so return match failure.
                MyMatch = new MatchResult();
                MyMatch.TypeOfResult = MatchResultCodes.NoMatchNoResult;
                return MyMatch;
            }
            // range check
            if (rowpick >= ds.Tables[0].Rows.Count || rowpick < 0)
            {
                MyMatch = new MatchResult();
                MyMatch.TypeOfResult = MatchResultCodes.NoMatchNoResult;
                return MyMatch;
            }

            // get actual datarow from row index
            DataRow SelectedMatch = ds.Tables[0].Rows[rowpick];

            // Initialise a new match result object
            MyMatch = new MatchResult();

            // Fill datastructure properties should this match be selected.
            MyMatch.MatchedRecordScore = Convert.ToDouble(SelectedMatch["GAZOPS_SCORE"]);
            MyMatch.TypeOfResult = MatchResultCodes.SingleMatch;
            MyMatch.CacheIdentifier = "";// no need for this as this is the end of the process

            // now return the selected match result and fetch the record.
            FetchRecordResult fetched = FetchRecord(SelectedMatch["LOCATOR_ID"].ToString(), RecordIdentifierType.LocatorId);
            if (fetched.TableData == null)
                MyMatch.TypeOfResult = MatchResultCodes.NoMatchNoResult;
            else
                MyMatch.MatchedRecord = ConvertDataTableToMatchedRecord(fetched.TableData.ToDataTable());

            // If there is any custom messages, even if we have a match we should display the message first before
            // allowing the user to proceed with the match result.
            if (!string.IsNullOrEmpty(_CustomMessage))
            {
                MyMatch = new MatchResult();
                MyMatch.TypeOfResult = MatchResultCodes.CustomMessage;
                MyMatch.CustomMessage = _CustomMessage;
                return MyMatch;
            }
            // return the match
            else return MyMatch;
        }

        public override RectifyResult Rectify(string inQuery, bool inUseFuzzySearch)
        {
            // Initialise custom message.
            _CustomMessage = "";

            // New Match. Lookup records.
            DataTable tmp = LookupTag(inQuery, inUseFuzzySearch);
            // Check for any custom messages. If so display them and exit.
            if (!string.IsNullOrEmpty(_CustomMessage))
            {
                RectifyResult TempRectify = new RectifyResult();
                TempRectify.TypeOfResult = RectifyResultCodes.CustomMessage;
                TempRectify.CustomMessage = _CustomMessage;
                return TempRectify;
            }
            // Create a match result
            // Null table means no match results. LocatorBad
            else if (tmp == null)
            {
                RectifyResult rtn = new RectifyResult();
                rtn.TypeOfResult = RectifyResultCodes.NoMatchNoResult;
                return rtn;
            }
            // Single table row means its a locator or LocatorBad record.
            else if (tmp.Rows.Count == 1)
            {
                RectifyResult r = new RectifyResult();
                r.TypeOfResult = RectifyResultCodes.SingleMatch;
                r.RectifyRecordScore = Convert.ToDouble(tmp.Rows[0]["GAZOPS_SCORE"]);
                FetchRecordResult fetched = FetchRecord(tmp.Rows[0]["LOCATOR_ID"].ToString(), RecordIdentifierType.LocatorId);
                if (fetched.TableData == null)
                {
                    r.TypeOfResult = string.IsNullOrEmpty(_CustomMessage) ? RectifyResultCodes.NoMatchNoResult : RectifyResultCodes.CustomMessage;
                    r.CustomMessage = _CustomMessage;
                }
                else
                    r.MatchedRecord = ConvertDataTableToMatchedRecord(fetched.TableData.ToDataTable());
                return r;
            }
            // Multiple Locator/LocatorBas records
            else if (tmp.Rows.Count > 1)
            {
                RectifyResult rtn = new RectifyResult();
                rtn.TypeOfResult = RectifyResultCodes.NoMatchNoResult;
                return rtn;
            }
            else
            {
                // Points match but failed due or something changed since query was performed
                RectifyResult rtn = new RectifyResult();
                rtn.TypeOfResult = RectifyResultCodes.NoMatchNoResult;
                return rtn;
            }
        }

        /// <summary>
        /// Geocodes a string and returns a geocode result
        /// </summary>
        /// <param name="inQuery">The string to geocode</param>
        /// <param name="inUseFuzzySearch">Whether to use a fuzzy search</param>
        /// <returns></returns>
        public override GeocodeResult Geocode(string inQuery, bool inUseFuzzySearch)
        {
            // Initialise custom message.
            _CustomMessage = "";
            
            GeocodeResult rtn = new GeocodeResult();
            DataTable tmp = LookupTag(inQuery, inUseFuzzySearch);
            // LookupTag never returns null, so an empty result lands in the last branch below. A
            // service error is reported with its text.
            if (!string.IsNullOrEmpty(_CustomMessage))
            {
                rtn.TypeOfResult = GeoCodeResultCodes.CustomMessage;
                rtn.CustomMessage = _CustomMessage;
            }
            else if (tmp == null)
            {
                rtn.TypeOfResult = GeoCodeResultCodes.NoMatchNoResult;
            }
            else if (tmp.Rows.Count == 1)
            {
                rtn.TypeOfResult = GeoCodeResultCodes.GeocodeSuccessful;
                rtn.GeocodedRecordScore = Convert.ToDouble(tmp.Rows[0]["GAZOPS_SCORE"]);
                // A fetch that ends in NoMatchNoResult leaves TableData unset, and a record
                // without easting or northing has no location to return.
                FetchRecordResult fetched = FetchRecord(tmp.Rows[0]["LOCATOR_ID"].ToString(), RecordIdentifierType.LocatorId);
                if (fetched.TableData == null || !(fetched.TableData.Rows[0]["LOCATOR_POINT"] is Point))
                {
                    rtn.TypeOfResult = string.IsNullOrEmpty(_CustomMessage) ? GeoCodeResultCodes.NoMatchNoResult : GeoCodeResultCodes.CustomMessage;
                    rtn.CustomMessage = _CustomMessage;
                }
                else
                    rtn.GeocodedLocation = (Point)fetched.TableData.Rows[0]["LOCATOR_POINT"];
            }
            else if (tmp.Rows.Count > 1)
            {
                rtn.TypeOfResult = GeoCodeResultCodes.NoMatchNoResult;
            }
            else
            {
                rtn.TypeOfResult = GeoCodeResultCodes.NoMatchNoResult;
            }
            return rtn;
        }

        /// <summary>
        /// Fetch a record by a record identifier
        /// </summary>
        /// <param name="inRecordId">A record identifier</param>
        /// <param name="inRecordIdType">The type of identifier (see options)</param>
        /// <returns></returns>
        public override FetchRecordResult FetchRecord(string inRecordId, RecordIdentifierType inRecordIdType)
        {
            // Initialise custom message.
            _CustomMessage = "";
            
            // Modifiable datatable
            DataTable tmp = null;
            // GazOps fetch can only search by unique and alias ids
            if (inRecordIdType == RecordIdentifierType.LocatorFamilyId || inRecordIdType == RecordIdentifierType.LocatorId)
            {
                tmp = FetchRecordLookupTag(inRecordId, inRecordIdType);
            }

            if (tmp == null)
            {
                FetchRecordResult rtn = new FetchRecordResult();
                rtn.TypeOfResult = FetchRecordResultCodes.NoMatchNoResult;
                return rtn;
            }
            else if (tmp.Rows.Count == 1)
            {
                FetchRecordResult rtn2 = new FetchRecordResult();
                rtn2.TableData = ConvertDataTableToResultTable(tmp);
                rtn2.TypeOfResult = FetchRecordResultCodes.SingleRecord;
                return rtn2;
            }
            else
            {
                FetchRecordResult rtn = new FetchRecordResult();
                rtn.TypeOfResult = FetchRecordResultCodes.NoMatchNoResult;
                return rtn;
            }
        }


        // Searches street or place names through the Gazops client.
        private DataTable LookupTag(string inQuery, bool inIsFuzzy)
        {
            XmlDocument tmp = null;
            // User Config to determine search type (StreetName or Place)
            if (_IsPlace)
            {
                // Place Name search. This calls the Gazops framework PlaceName method.
                tmp = _Gaz.PlaceNameMatch(inQuery, inIsFuzzy, -1, -1, null, 3000);
            }
            else
            {
                // Street search. This calls the Gazops framework Street method.
                tmp = _Gaz.StreetMatch(inQuery, inIsFuzzy, null, 3000);
            }


            // Initialise a datatable with a default schema matching a locator result.
            DataTable rtn = DefaultLocatorTable();
            // Add on specific parameters for the Gazops use case.
            rtn.Columns.Add("GAZOPS_SCORE", typeof(Double));
            // These extent values are never set or read in this method.
            double MinX = -1d;
            double MinY = -1d;
            double MaxX = -1d;
            double MaxY = -1d;

            // Based on result call appropriate row building method.
            switch (tmp.SelectSingleNode("//OPERATION_RESULT").InnerText)
            {
                // A match was found.
                case "matches":
                    foreach (XmlNode node in tmp.SelectNodes("//PICK_LIST_ENTRY"))
                    {
                        DataRow row = rtn.NewRow();
                        // Identity
                        row["LOCATOR_ID"] = node.SelectSingleNode("IDENTITY").InnerText;
                        // The identity fills both ids, so a fetch by family id finds the same
                        // record.
                        row["LOCATOR_FAMILY_ID"] = node.SelectSingleNode("IDENTITY").InnerText;

                        // Description
                        row["LOCATOR_DESCRIPTION"] = node.SelectSingleNode("DESCRIPTION").InnerText;

                        // Points and envelopes. Not supported. No point or envelope in Pick list.
                        row["LOCATOR_POINT"] = DBNull.Value;
                        row["LOCATOR_ENVELOPE"] = DBNull.Value;
                        
                        // Unique GazOps Properties. E.g. Score
                        row["GAZOPS_SCORE"] = Convert.ToDouble(node.SelectSingleNode("SCORE").InnerText, CultureInfo.InvariantCulture);

                        // Add row to datatable
                        rtn.Rows.Add(row);
                    }
                    break;
                // Any errors. Invalid security token.
                case "Invalid Security Token":
                    // Each error sets _CustomMessage and returns the empty table; callers test the
                    // message before the rows.
                    _CustomMessage = "Invalid Security Token. Please check Security Settings";
                    return rtn;
                // Not subscribed.
                case "Not Subscribed":
                    _CustomMessage = "Not Subscribed";
                    return rtn;
                // No clicks left
                case "Insufficient Clicks":
                    _CustomMessage = "Insufficient Clicks";
                    return rtn;
                // Current Server version not high enough
                case "Unsupported Operation":
                    _CustomMessage = "Unsupported";
                    return rtn;
                // Convert Custom Message to display. Display message when match result is returned.
                case "Custom Message":
                    _CustomMessage = tmp.SelectSingleNode("//CUSTOM_MESSAGE").InnerText;
                    return rtn;
                // No match found.
                case "No Match Found":
                    return rtn;
                // Unhandled
                default:
                    return rtn;
            }
            // rtn is later returned by method.
            return rtn;
        }

        // Fetches a street or place name record through the Gazops client.
        private DataTable FetchRecordLookupTag(string inRecordId, RecordIdentifierType inRecordIdType)
        {
            XmlDocument tmp = null;
            // Fetches use the nearest-to operation type that matches the street or place mode of
            // this target.
            eGazopsOperationTypes LookupType;
            // User Config to determine search type (StreetName or Place)
            if (_IsPlace)
            {
                LookupType = eGazopsOperationTypes.eGazopsPlaceName;
            }
            else
            {
                LookupType = eGazopsOperationTypes.eGazopsStreet;
            }

            // Call the GazopsDLL Method
            if (inRecordIdType == RecordIdentifierType.LocatorId)
            {
                tmp = _Gaz.FetchRecord(LookupType, inRecordId, null);
            }
            else
            {
                tmp = _Gaz.FetchRecord(LookupType, inRecordId, null);
            }
            // Initialise a datatable with a default schema matching a locator result.
            DataTable rtn = DefaultLocatorTable();
            // Initialise parameters to use a gazops extents to create envelope and point 
            double MinX = -1d;
            double MinY = -1d;
            double MaxX = -1d;
            double MaxY = -1d;
            double Easting = -1d;
            double Northing = -1d;

            // Based on the result call different row building methods
            switch (tmp.SelectSingleNode("//OPERATION_RESULT").InnerText)
            {
                // A successful fetch has occured.
                case "success":
                    // Build data types
                    foreach (XmlNode node in tmp.SelectNodes("//FETCHED_RECORD/F"))
                    {
                        switch (node.SelectSingleNode("N").InnerText)
                        {
                            // These are handled separately.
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
                                break;
                            default:
                                if (!rtn.Columns.Contains(node.SelectSingleNode("N").InnerText))
                                {
                                    rtn.Columns.Add(node.SelectSingleNode("N").InnerText, typeof(String));
                                }
                                break;
                        }
                    }
                    break;
                // Any errors. Invalid security token.
                case "Invalid Security Token":
                    _CustomMessage = "Invalid Security Token. Please check Security Settings";
                    return rtn;
                // Not subscribed.
                case "Not Subscribed":
                    _CustomMessage = "Not Subscribed";
                    return rtn;
                // No clicks left
                case "Insufficient Clicks":
                    _CustomMessage = "Insufficient Clicks";
                    return rtn;
                // Current Server version not high enough
                case "Unsupported Operation":
                    _CustomMessage = "Unsupported";
                    return rtn;
                // Convert Custom Message to display. Display message when match result is returned.
                case "Custom Message":
                    _CustomMessage = tmp.SelectSingleNode("//CUSTOM_MESSAGE").InnerText;
                    return rtn;
                // No match found.
                case "No Match Found":
                    return rtn;
                // Unhandled
                default:
                    return rtn;
            }
            // At this stage we have a successful return result, datatable has been created.
            // Now actually create a data row and populate the data table.
            DataRow row = rtn.NewRow();
            // The second pass fills a single row; if a field name repeats, the last value wins.
            foreach (XmlNode node in tmp.SelectNodes("//FETCHED_RECORD/F"))
            {
                // Handling for all Gazops returned fields.
                // Remove N, named field and add directly to datarow.
                switch (node.SelectSingleNode("N").InnerText)
                {
                    // Ignore
                    case "GAZOPS_ALIAS_ID":
                        // continue and break both move to the next field here, since the switch is
                        // the last statement in the loop.
                        continue;
                    case "GAZOPS_SCORE":
                        continue;
                    case "GAZOPS_UNIQUE_ID":
                        // Add to both identifiers.
                        row["LOCATOR_ID"] = node.SelectSingleNode("V").InnerText;
                        row["LOCATOR_FAMILY_ID"] = node.SelectSingleNode("V").InnerText;
                        continue;
                    case "GAZOPS_DESCRIPTION":
                        row["LOCATOR_DESCRIPTION"] = node.SelectSingleNode("V").InnerText;
                        continue;
                    case "GAZOPS_MINX":
                        // A value that will not parse leaves the coordinate at -1, so the point or
                        // envelope is just left out.
                        try { MinX = Convert.ToDouble(node.SelectSingleNode("V").InnerText, CultureInfo.InvariantCulture); }
                        catch (Exception) 
                        {
                        }
                        break;
                    case "GAZOPS_MAXX":
                        try { MaxX = Convert.ToDouble(node.SelectSingleNode("V").InnerText, CultureInfo.InvariantCulture); }
                        catch (Exception)
                        {
                        }
                        break;
                    case "GAZOPS_MINY":
                        try { MinY = Convert.ToDouble(node.SelectSingleNode("V").InnerText, CultureInfo.InvariantCulture); }
                        catch (Exception)
                        {
                        }
                        break;
                    case "GAZOPS_MAXY":
                        try { MaxY = Convert.ToDouble(node.SelectSingleNode("V").InnerText, CultureInfo.InvariantCulture); }
                        catch (Exception)
                        {
                        }
                        break;
                    case "GAZOPS_EASTING":
                        try { Easting = Convert.ToDouble(node.SelectSingleNode("V").InnerText, CultureInfo.InvariantCulture); }
                        catch (Exception)
                        {
                        }
                        break;
                    case "GAZOPS_NORTHING":
                        try { Northing = Convert.ToDouble(node.SelectSingleNode("V").InnerText, CultureInfo.InvariantCulture); }
                        catch (Exception)
                        {
                        }
                        break;

                    // Any other returned field is added as a column with its value.
                    default:
                        // Add column if not already present.
                        if (!rtn.Columns.Contains(node.SelectSingleNode("N").InnerText))
                        {
                            rtn.Columns.Add(node.SelectSingleNode("N").InnerText, typeof(String));
                        }
                        // Handle native data type of FieldValue element.
                        if (node.SelectSingleNode("V").Attributes.GetNamedItem("tp") == null)
                        {
                            row[node.SelectSingleNode("N").InnerText] = node.SelectSingleNode("V").InnerText;
                        }
                        else
                        {
                            row[node.SelectSingleNode("N").InnerText] = node.SelectSingleNode("V").InnerXml;
                        }
                        break;
                }
            }
            // Both populate easting and northing, add them to the envelopes.
            if ((Easting != -1d) && (Northing != -1d))
            {
                row["LOCATOR_POINT"] = MakePoint(Easting, Northing);
                row["LOCATOR_ENVELOPE"] = MakeEnvelope(Easting, Northing, Easting, Northing);
            }
            else
            {
                // Dont to either, record has not easting or northing.
                row["LOCATOR_POINT"] = DBNull.Value;
                row["LOCATOR_ENVELOPE"] = DBNull.Value;
            }
            // Now adding in the envelope formed by the gazops Min/Max Extents.

            // Only when all extents were returned.
            if ((MinX != -1d) && (MinY != -1d) && (MaxX != -1d) && (MaxY != -1d))
                row["LOCATOR_ENVELOPE"] = MakeEnvelope(MinX, MinY, MaxX, MaxY);

            // Now the row is created add to the datatable.
            rtn.Rows.Add(row);
            // Return populated data table.
            return rtn;
        }

        // Not Supported as not a support use case with Gazops.
        public override MergeableResult MergeableGeocode(string inQuery, bool inUseFuzzySearch)
        {
            // Merged results are not offered by this locator, so all three merge methods return
            // null.
            return null;
        }

        public override MergeableResult MergeableMatch(string inQuery, bool inUseFuzzySearch, string inPickedItem, string inCacheID, string inPresentationStyle)
        {
            return null;
        }

        public override MergeableResult MergeableRectify(string inQuery, bool inUseFuzzySearch)
        {
            return null;
        }
    }
}
