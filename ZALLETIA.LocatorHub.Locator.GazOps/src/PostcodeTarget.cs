/*
 * Answers postcode queries for a locator plug-in by calling a gazetteer service through
 * GazopsClient and turning its XML replies into locator DataTables. Match, Rectify and Geocode all
 * go through LookupTag, which calls PostcodeMatch and adds at most one row. FetchRecord goes
 * through FetchRecordLookupTag, which calls the service's FetchRecord. Match and MatchNext also
 * call FetchRecord to get the full record for a chosen row, using its LOCATOR_ID. The
 * _CustomMessage field is shared: each public operation clears it, the lookup helpers set it when
 * the service reports a failure, and callers read it after the lookup to pick a CustomMessage
 * result. Match saves pick lists through the base class's CurrentCacheProvider, and MatchNext
 * reads them back by cache identifier.
 */
using System;
using System.Globalization;
using System.Data;
using System.Xml;
using ZALLETIA.LocatorHub.Kernal;
using ZALLETIA.LocatorHub.Client;
using ZALLETIA.LocatorHub.Client.Configuration;
using ZALLETIA.LocatorHub.Kernal.Diagnostics;
using ZALLETIA.GazOps.Framework.GazopsCore;

namespace ZALLETIA.LocatorHub.Locator.GazOps
{
    /// <summary>
    /// Each query type has its own result codes, but every type follows the same order of checks on
    /// the lookup: service message first, then null table, one row, several rows, none.
    /// </summary>
    internal class PostcodeTarget : TargetLogic
    {
        #region PrivateFields

            /// <summary>
            /// Set by Init. The cast throws if the configuration is some other plug-in properties
            /// type, and a null configuration leaves this field null.
            /// </summary>
            GazOpsLocatorProperties _Config;
            /// <summary>
            /// Every lookup calls this client. A null client makes both lookup helpers throw
            /// NullReferenceException on their first call.
            /// </summary>
            GazopsClient _Gaz = null;
            /// <summary>
            /// Text of the last service failure. A non-empty value turns the current operation's
            /// result into a CustomMessage result. Because this is an instance field, calls running
            /// at the same time on one instance share it.
            /// </summary>
            string _CustomMessage = "";

        #endregion

        #region Constructors

        public PostcodeTarget(GazopsClient inGaz)
        {
            _Gaz = inGaz;
        }

        #endregion

        #region TargetLogic overrides

        public override void Init(PlugInProperties inConfiguration, ICacheProvider inCacheEngine, DiagnosticTrace inLastTrace, OperationCancelContext inCancel)
        {
            // Base setup runs first, so the plug-in state held by the base class is in place
            // before the configuration is kept.
            base.Init(inConfiguration, inCacheEngine, inLastTrace, inCancel);

            _Config = (GazOpsLocatorProperties)inConfiguration;
        }

        /// <summary>
        /// The order of checks matters: the message is tested before the table, because a failed
        /// lookup still returns a table with no rows. Without that check, a failure would be
        /// reported as NoMatchNoResult.
        /// </summary>
        public override MatchResult Match(string inQuery, bool inUseFuzzySearch, string inPickedItem, string inCacheID)
        {
            if (!String.IsNullOrEmpty(inPickedItem)) return MatchNext(inQuery, inUseFuzzySearch, inPickedItem, inCacheID);

            // Cleared before the lookup so that a message left by an earlier call is not read as
            // this call's failure.
            _CustomMessage = "";
            DataTable lookup = LookupTag(inQuery);

            MatchResult res;
            if (!String.IsNullOrEmpty(_CustomMessage))
            {
                res = new MatchResult();
                res.TypeOfResult = MatchResultCodes.CustomMessage;
                res.CustomMessage = _CustomMessage;
                return res;
            }
            else if (lookup == null)
            {
                res = new MatchResult();
                res.TypeOfResult = MatchResultCodes.NoMatchNoResult;
                return res;
            }
            else if (lookup.Rows.Count == 1)
            {
                res = new MatchResult();
                res.TypeOfResult = MatchResultCodes.SingleMatch;
                res.MatchedRecordScore = 100;
                // The single row holds only the lookup columns, so the full record is fetched
                // again by its LOCATOR_ID, which is the postcode, and treated as a family
                // identifier. A fetch that finds no record gives no result, or the service's message.
                FetchRecordResult fetched = FetchRecord(lookup.Rows[0]["LOCATOR_ID"].ToString(), RecordIdentifierType.LocatorFamilyId);
                if (fetched.TableData == null)
                {
                    res.TypeOfResult = String.IsNullOrEmpty(_CustomMessage) ? MatchResultCodes.NoMatchNoResult : MatchResultCodes.CustomMessage;
                    res.CustomMessage = _CustomMessage;
                }
                else
                    res.MatchedRecord = base.ConvertDataTableToMatchedRecord(fetched.TableData.ToDataTable());
                return res;
            }
            else if (lookup.Rows.Count > 1)
            {
                // Several rows become a pick list. Nothing is fetched yet; the client chooses an
                // item and calls back with its index and the cache identifier.
                res = new MatchResult();
                res.TypeOfResult = MatchResultCodes.PickList;

                //Build a list of possible matches
                PickItemCollection pic = new PickItemCollection();

                // Each pick item carries score 100, the row's description and the row's index.
                // That index comes back as inPickedItem. For example, three rows give items 0, 1
                // and 2, and picking 2 makes MatchNext read Rows[2].
                int row = 0;
                foreach (DataRow rw in lookup.Rows)
                {
                    pic.Add(new PickItem(100, rw["LOCATOR_DESCRIPTION"].ToString(), row, false));
                    row++;
                }


                //Saving results to cache.
                //We do this so that the client can call match next on the results
                DataSet cachedData = new DataSet();
                // The lookup table is stored as the only table of a new DataSet, so MatchNext
                // finds it again as Tables[0] in the same row order.
                cachedData.Tables.Add(lookup);
                // The identifier returned by the provider is the value the client must send back
                // as inCacheID.
                res.CacheIdentifier = base.CurrentCacheProvider.SaveToCache(cachedData);

                res.PickListItems = pic;


                return res;


            }
            else
            {
                // Reached when the table has no rows and no message was set, as for "No Match
                // Found", an unknown result code or an empty custom message.
                res = new MatchResult();
                res.TypeOfResult = MatchResultCodes.NoMatchNoResult;
                return res;
            }


        }

        /// <summary>
        /// Resolves a pick. It reloads the cached table, takes the row whose index is inPickedItem,
        /// and fetches that row's full record by its LOCATOR_ID as a family identifier.
        /// </summary>
        public override MatchResult MatchNext(string inQuery, bool inUseFuzzySearch, string inPickedItem, string inCacheID)
        {
            _CustomMessage = "";
            MatchResult result = null;
            // A null DataSet for this identifier is reported as CachedQueryResultsTimedOut, and no
            // service call is made.
            DataSet cachedData = base.CurrentCacheProvider.OpenFromCache(inCacheID);

            if (cachedData == null)
            {
                result = new MatchResult();
                result.TypeOfResult = MatchResultCodes.CachedQueryResultsTimedOut;
                return result;
            }

            //Choose a result from the list of stuff
           int pickIdx = 0;
            // inPickedItem must parse as an integer row index. Text such as "abc", or null, gives
            // NoMatchNoResult.
            if (!int.TryParse(inPickedItem, out pickIdx))
            {
                result = new MatchResult();
                result.TypeOfResult = MatchResultCodes.NoMatchNoResult;
                return result;

            }

            // The index must lie between 0 and Rows.Count - 1. With three cached rows, "3" or "-1"
            // gives NoMatchNoResult.
            if (pickIdx >= cachedData.Tables[0].Rows.Count || pickIdx < 0)
            {
                result = new MatchResult();
                result.TypeOfResult = MatchResultCodes.NoMatchNoResult;
                return result;

            }
                        
            DataRow originalMatchRow = cachedData.Tables[0].Rows[pickIdx];

            result = new MatchResult();
            result.MatchedRecordScore = 100;
            result.TypeOfResult = MatchResultCodes.SingleMatch;
            // A resolved single match carries no cache identifier.
            result.CacheIdentifier = "";
            // FetchRecord clears _CustomMessage and sets it again on a service failure, so the
            // check below sees only this fetch's message.
            FetchRecordResult fetched = FetchRecord(originalMatchRow["LOCATOR_ID"].ToString(), RecordIdentifierType.LocatorFamilyId);
            if (fetched.TableData == null)
                result.TypeOfResult = MatchResultCodes.NoMatchNoResult;
            else
                result.MatchedRecord = base.ConvertDataTableToMatchedRecord(fetched.TableData.ToDataTable());
            
            // A message from the fetch replaces the whole result, dropping any record, score or
            // result code set above.
            if (!String.IsNullOrEmpty(_CustomMessage))
            {
                result = new MatchResult();
                result.TypeOfResult = MatchResultCodes.CustomMessage;
                result.CustomMessage = _CustomMessage;
                return result;
            }
            else
                return result;
            
        }

        /// <summary>
        /// Uses the same lookup as Match, but several rows give NoMatchTooVague instead of a pick
        /// list, and nothing is cached.
        /// </summary>
        public override RectifyResult Rectify(string inQuery, bool inUseFuzzySearch)
        {
            _CustomMessage = "";
            DataTable lookup = LookupTag(inQuery);

            RectifyResult res;
            // A service error is reported with its text, as Match does. A null table gives
            // NoMatchTooVague here, while an empty table gives NoMatchNoResult.
            if (!String.IsNullOrEmpty(_CustomMessage))
            {
                res = new RectifyResult();
                res.TypeOfResult = RectifyResultCodes.CustomMessage;
                res.CustomMessage = _CustomMessage;
                return res;
            }
            else if (lookup == null)
            {
                res = new RectifyResult();
                res.TypeOfResult = RectifyResultCodes.NoMatchTooVague;
                return res;
            }
            else if (lookup.Rows.Count == 1)
            {
                res = new RectifyResult();
                res.TypeOfResult = RectifyResultCodes.SingleMatch;
                res.RectifyRecordScore = 100;
                // Same refetch as in Match. The postcode in LOCATOR_ID is looked up again as a
                // family identifier to get the full record.
                FetchRecordResult fetched = FetchRecord(lookup.Rows[0]["LOCATOR_ID"].ToString(), RecordIdentifierType.LocatorFamilyId);
                if (fetched.TableData == null)
                {
                    res.TypeOfResult = String.IsNullOrEmpty(_CustomMessage) ? RectifyResultCodes.NoMatchNoResult : RectifyResultCodes.CustomMessage;
                    res.CustomMessage = _CustomMessage;
                }
                else
                    res.MatchedRecord = base.ConvertDataTableToMatchedRecord(fetched.TableData.ToDataTable());
                return res;
            }
            else if (lookup.Rows.Count > 1)
            {
                // No pick list is offered for Rectify, so several candidates only report that the
                // query was too vague.
                res = new RectifyResult();
                res.TypeOfResult = RectifyResultCodes.NoMatchTooVague;


                return res;


            }
            else
            {
                // An empty table with no message, for example "No Match Found", ends here.
                res = new RectifyResult();
                res.TypeOfResult = RectifyResultCodes.NoMatchNoResult;
                return res;
            }
        }

        /// <summary>
        /// Only a single row yields a point. The more-than-one branch reports NoMatchTooVague,
        /// the empty-table branch reports NoMatchNoResult, and a service error its text.
        /// </summary>
        public override GeocodeResult Geocode(string inQuery, bool inUseFuzzySearch)
        {
            _CustomMessage = "";
            // The result is created first. Each branch sets only the result code and, on success,
            // the score and the point.
            GeocodeResult res = new GeocodeResult();

            DataTable lookup = LookupTag(inQuery);

            if (!String.IsNullOrEmpty(_CustomMessage))
            {
                res.TypeOfResult = GeoCodeResultCodes.CustomMessage;
                res.CustomMessage = _CustomMessage;
            }
            else if (lookup == null)
            {
                res.TypeOfResult = GeoCodeResultCodes.NoMatchNoResult;
            }
            else
                // When the service gave no easting or northing the point column holds DBNull,
                // and there is no location to return.
                if (lookup.Rows.Count == 1 && lookup.Rows[0]["LOCATOR_POINT"] is Point)
                {
                    res.TypeOfResult = GeoCodeResultCodes.GeocodeSuccessful;
                    res.GeocodedRecordScore = 100;
                    // The cell already holds the Point made by base.MakePoint in LookupTag, so it
                    // is cast, not rebuilt.
                    res.GeocodedLocation = (Point)lookup.Rows[0]["LOCATOR_POINT"];

                }
                else
                    if (lookup.Rows.Count > 1)
                    {
                        res.TypeOfResult = GeoCodeResultCodes.NoMatchTooVague;
                    }
                    else
                    {
                        // Reached both for an empty table and for a single row whose LOCATOR_POINT
                        // is DBNull.
                        res.TypeOfResult = GeoCodeResultCodes.NoMatchNoResult;
                    }

            return res;
        }

        /// <summary>
        /// Both identifier types go through the same lookup. Any other type leaves lookup null and
        /// gives NoMatchNoResult.
        /// </summary>
        public override FetchRecordResult FetchRecord(string inRecordId, RecordIdentifierType inRecordIdType)
        {
            // Cleared here as well. When Match, MatchNext or Rectify call FetchRecord, the message
            // they read afterwards belongs to this fetch.
            _CustomMessage = "";
            DataTable lookup = null;

            // if type record identifyer we always use the LOCATOR_ID field and perform a full match on that
            // Though the REcord IDentifier type record is not really supported...
            if (inRecordIdType == RecordIdentifierType.LocatorId || 
                inRecordIdType == RecordIdentifierType.LocatorFamilyId)
            {
                // The lookup helper itself calls the service the same way for both identifier
                // types.
                lookup = FetchRecordLookupTag(inRecordId, inRecordIdType);
            }

            FetchRecordResult res;
            if (lookup == null)
            {
                res = new FetchRecordResult();
                res.TypeOfResult = FetchRecordResultCodes.NoMatchNoResult;
                return res;
            }
            else if (lookup.Rows.Count == 1)
            {
                res = new FetchRecordResult();
                // Exactly one row counts as found. An empty table, which covers service errors and
                // no match, gives NoMatchNoResult.
                res.TableData = base.ConvertDataTableToResultTable(lookup);           
                res.TypeOfResult = FetchRecordResultCodes.SingleRecord;
                return res;
            }
            else
            {
                res = new FetchRecordResult();
                res.TypeOfResult = FetchRecordResultCodes.NoMatchNoResult;
                return res;
            }

        }

        #endregion

        #region Private properties

        /// <summary>
        /// Sends the postcode to PostcodeMatch and reads OPERATION_RESULT. On "success" it adds
        /// string columns for the F fields and fills one row. Each known failure sets
        /// _CustomMessage and returns the table without rows. "No Match Found" and any other value
        /// return it without rows and without a message. A reply with no OPERATION_RESULT node
        /// throws NullReferenceException, because SelectSingleNode returns null.
        /// </summary>
        private DataTable LookupTag(string inPostcode)
        {
           

            XmlDocument xmlResult = _Gaz.PostcodeMatch(inPostcode, null);

            DataTable outTable = base.DefaultLocatorTable();

            // Bounding-box values. Each stays -1 unless its GAZOPS_ field parses, and the final
            // envelope is built only when all four differ from -1.
            double mnx = -1, mny = -1, mxx = -1, mxy = -1;


            switch (xmlResult.SelectSingleNode("//OPERATION_RESULT").InnerText)
            {
                case "success":
                     {
                         // The first pass only adds columns, before the row is created. Fields
                         // other than the four names in the switch get a column, so the
                         // bounding-box fields get columns that the second pass never fills.
                         foreach (XmlNode fieldNode in xmlResult.SelectNodes("//FIELDS/F"))
                         {
                             switch(fieldNode.SelectSingleNode("N").InnerText)
                             {
                                 case("GAZOPS_EASTING"):
                                    // Inside the switch, continue moves on to the next F element
                                    // and skips the column step below.
                                    continue;
                                     case("POSTCODE"):
                                     continue;
                                 case("GAZOPS_NORTHING"):
                                     continue;
                                 case("GAZOPS_NOTHING"):
                                     continue;
                                              
                             }    

                              //Make sure the column is in the data table
                              if (!outTable.Columns.Contains(fieldNode.SelectSingleNode("N").InnerText))
                              {
                                  outTable.Columns.Add(fieldNode.SelectSingleNode("N").InnerText, typeof(String));
                              }
                         }
                         break;
                     }
                // Every failure returns the table without rows. Callers see the non-empty
                // _CustomMessage and report it instead of a no-match result.
                case "Invalid Security Token":
                     _CustomMessage = "Invalid Security Token. Please check Security Settings";
                     return outTable;
                     
                case "Not Subscribed":
                    _CustomMessage = "Not Subscribed";
                    return outTable;
                case "Insufficient Clicks":
                     _CustomMessage = "Insufficient Clicks";
                     return outTable;
                     
                case "Unsupported Operation":
                     _CustomMessage = "Unsupported";
                     return outTable;
                     
                case "Custom Message":
                     // The service's own text becomes the message. If that text is empty, callers
                     // treat the reply as no match, and a reply with no CUSTOM_MESSAGE node
                     // throws.
                     _CustomMessage = xmlResult.SelectSingleNode("//CUSTOM_MESSAGE").InnerText;
                     return outTable;
                // Without a message, callers report this empty table as NoMatchNoResult in Match,
                // Rectify and Geocode alike.
                case "No Match Found":
                    return outTable;

                default:
                    return outTable;
             }


            //We have some data to put into this result....
            //somehow  :-)

            DataRow lastRow = outTable.NewRow();

            // The reply's POSTCODE fills the id, the family id and the description. That makes the
            // postcode itself the id that FetchRecord later receives.
            lastRow["LOCATOR_ID"] = xmlResult.SelectSingleNode("//POSTCODE").InnerText;
            lastRow["LOCATOR_FAMILY_ID"] = xmlResult.SelectSingleNode("//POSTCODE").InnerText;
            lastRow["LOCATOR_DESCRIPTION"] = xmlResult.SelectSingleNode("//POSTCODE").InnerText;

            //Add the point geometry
            if (!String.IsNullOrEmpty(xmlResult.SelectSingleNode("//GAZOPS_EASTING").InnerText) && !String.IsNullOrEmpty(xmlResult.SelectSingleNode("//GAZOPS_NORTHING").InnerText))
            {
                // Both values are parsed with the invariant culture, so "531500.5" reads the same
                // under any server locale. A value that is not a number throws FormatException
                // here, unlike the bounding-box fields below, whose errors are swallowed.
                lastRow["LOCATOR_POINT"] = base.MakePoint(Convert.ToDouble(xmlResult.SelectSingleNode("//GAZOPS_EASTING").InnerText, CultureInfo.InvariantCulture), Convert.ToDouble(xmlResult.SelectSingleNode("//GAZOPS_NORTHING").InnerText, CultureInfo.InvariantCulture));
                // A zero-size envelope at the point, with min and max equal on each axis. It is
                // replaced below if all four bounding-box values arrive.
                lastRow["LOCATOR_ENVELOPE"] = base.MakeEnvelope(Convert.ToDouble(xmlResult.SelectSingleNode("//GAZOPS_EASTING").InnerText, CultureInfo.InvariantCulture), Convert.ToDouble(xmlResult.SelectSingleNode("//GAZOPS_NORTHING").InnerText, CultureInfo.InvariantCulture), Convert.ToDouble(xmlResult.SelectSingleNode("//GAZOPS_EASTING").InnerText, CultureInfo.InvariantCulture), Convert.ToDouble(xmlResult.SelectSingleNode("//GAZOPS_NORTHING").InnerText, CultureInfo.InvariantCulture));
            }
            else
            {
                // If either coordinate is empty, the point is DBNull, and Geocode then reports
                // NoMatchNoResult for this row.
                lastRow["LOCATOR_POINT"] = System.DBNull.Value;
                lastRow["LOCATOR_ENVELOPE"] = System.DBNull.Value;
            }


            //Now take the data returned and loop around it, adding each item as a column in our table.
            foreach (XmlNode fieldNode in xmlResult.SelectNodes("//FIELDS/F"))
            {
                // The second pass fills the row. Easting, northing, postcode and the four
                // bounding-box fields are used here or skipped, and get no value in a column of
                // their own.
                switch (fieldNode.SelectSingleNode("N").InnerText)
                {
                    case ("GAZOPS_EASTING"):
                        continue;
                    case ("POSTCODE"):
                        continue;
                    case ("GAZOPS_NORTHING"):
                        continue;
                    case ("GAZOPS_MINX"):
                        try
                        {
                            mnx = Convert.ToDouble(fieldNode.SelectSingleNode("V").InnerText, CultureInfo.InvariantCulture);
                        }
                        catch (Exception) { }
                        continue;

                    case ("GAZOPS_MAXX"):
                        try
                        {
                            mxx = Convert.ToDouble(fieldNode.SelectSingleNode("V").InnerText, CultureInfo.InvariantCulture);
                        }
                        catch (Exception) { }
                        continue;

                    case ("GAZOPS_MINY"):
                        try
                        {
                            mny = Convert.ToDouble(fieldNode.SelectSingleNode("V").InnerText, CultureInfo.InvariantCulture);
                        }
                        catch (Exception) { }
                        continue;

                    case ("GAZOPS_MAXY"):
                        try
                        {
                            mxy = Convert.ToDouble(fieldNode.SelectSingleNode("V").InnerText, CultureInfo.InvariantCulture);
                        }
                        catch (Exception) { }
                        continue;


                }

                //Make sure the column is in the data table
                if (!outTable.Columns.Contains(fieldNode.SelectSingleNode("N").InnerText))
                {
                    outTable.Columns.Add(fieldNode.SelectSingleNode("N").InnerText, typeof(String));
                }


                // A V element with a tp attribute stores its inner markup as text, otherwise only
                // its text content is stored. An F element without V throws
                // NullReferenceException.
                if (fieldNode.SelectSingleNode("V").Attributes.GetNamedItem("tp") == null)
                {
                    lastRow[fieldNode.SelectSingleNode("N").InnerText] = fieldNode.SelectSingleNode("V").InnerText;
                }
                else
                {
                    lastRow[fieldNode.SelectSingleNode("N").InnerText] = fieldNode.SelectSingleNode("V").InnerXml;
                }


            }

            // All four bounds must have been read. For example, 100, 200, 150 and 260 replace the
            // point envelope with that box. A real coordinate of exactly -1 counts as missing.
            if (mnx != -1 && mny != -1 && mxx != -1 && mxy != -1)
                lastRow["LOCATOR_ENVELOPE"] = base.MakeEnvelope(mnx, mny, mxx, mxy);
            
            // This is the only row LookupTag adds.
            outTable.Rows.Add(lastRow);

            return outTable;

        }

         /// <summary>
         /// Fetches one postcode record by id through the service's FetchRecord and builds a row as
         /// LookupTag does, but it reads fields from FETCHED_RECORD. It takes the postcode and the
         /// position from the fields themselves, not from separate nodes. Both identifier types
         /// send the same request.
         /// </summary>
         private DataTable FetchRecordLookupTag(string inRecordId, RecordIdentifierType inRecordIdType)
        {
             XmlDocument xmlResult = null; 


             if (inRecordIdType == RecordIdentifierType.LocatorFamilyId)
             {
                 xmlResult = _Gaz.FetchRecord(eGazopsOperationTypes.eGazopsPostcode, inRecordId, null); 
             }
             else
             {
                 xmlResult = _Gaz.FetchRecord(eGazopsOperationTypes.eGazopsPostcode, inRecordId, null); 
             }

            DataTable outTable = base.DefaultLocatorTable();

            // hx and hy hold the point's easting and northing. They stay -1 unless their fields
            // parse.
            double mnx = -1, mny = -1, mxx = -1, mxy = -1, hx = -1, hy = -1;

            //We have some data to put into this result....
            //somehow  :-)
            switch (xmlResult.SelectSingleNode("//OPERATION_RESULT").InnerText)
            {
                case "success":
                    {
                        // Columns are added only for fields outside this switch, so the position,
                        // postcode and bounding-box values never get columns of their own.
                        foreach (XmlNode fieldNode in xmlResult.SelectNodes("//FETCHED_RECORD/F"))
                        {
                            switch (fieldNode.SelectSingleNode("N").InnerText)
                            {
                                case ("GAZOPS_EASTING"):
                                    continue;
                                case ("POSTCODE"):
                                    continue;
                                case ("GAZOPS_NORTHING"):
                                    continue;
                                case ("GAZOPS_MINX"):
                                    continue;
                                case ("GAZOPS_MAXX"):
                                    continue;
                                case ("GAZOPS_MINY"):
                                    continue;
                                case ("GAZOPS_MAXY"):
                                    continue;

                            }

                            //Make sure the column is in the data table
                            if (!outTable.Columns.Contains(fieldNode.SelectSingleNode("N").InnerText))
                            {
                                outTable.Columns.Add(fieldNode.SelectSingleNode("N").InnerText, typeof(String));
                            }
                        }
                        break;
                    }

                case "Invalid Security Token":
                    _CustomMessage = "Invalid Security Token. Please check Security Settings";
                    // Failures mirror LookupTag: the table is returned without rows, with the
                    // message set for the caller.
                    return outTable;

                case "Not Subscribed":
                    _CustomMessage = "Not Subscribed";
                    return outTable;
                case "Insufficient Clicks":
                    _CustomMessage = "Insufficient Clicks";
                    return outTable;

                case "Unsupported Operation":
                    _CustomMessage = "Unsupported";
                    return outTable;

                case "Custom Message":
                    _CustomMessage = xmlResult.SelectSingleNode("//CUSTOM_MESSAGE").InnerText;
                    return outTable;
                case "No Match Found":
                    return outTable;

                default:
                    return outTable;
            }


            // Service failures have returned above, so this row is built only for a "success"
            // reply.
            DataRow lastRow = outTable.NewRow();

            //Now take the data returned and loop around it, adding each item as a column in our table.
            foreach (XmlNode fieldNode in xmlResult.SelectNodes("//FETCHED_RECORD/F"))
                        {
                 switch (fieldNode.SelectSingleNode("N").InnerText)
                 {
                     case ("GAZOPS_MINX"):
                         try
                         {
                             mnx = Convert.ToDouble(fieldNode.SelectSingleNode("V").InnerText, CultureInfo.InvariantCulture);
                         }
                         catch (Exception) { }
                         continue;

                     case ("GAZOPS_MAXX"):
                         try
                         {
                             mxx = Convert.ToDouble(fieldNode.SelectSingleNode("V").InnerText, CultureInfo.InvariantCulture);
                         }
                         catch (Exception) { }
                         continue;

                     case ("GAZOPS_MINY"):
                         try
                         {
                             mny = Convert.ToDouble(fieldNode.SelectSingleNode("V").InnerText, CultureInfo.InvariantCulture);
                         }
                         catch (Exception) { }
                         continue;

                     case ("GAZOPS_MAXY"):
                         try
                         {
                             mxy = Convert.ToDouble(fieldNode.SelectSingleNode("V").InnerText, CultureInfo.InvariantCulture);
                         }
                         catch (Exception) { }
                         continue;

            
                     case ("POSTCODE"):
                         // A record without a POSTCODE field leaves the id, family id and
                         // description at the new row's defaults.
                         lastRow["LOCATOR_ID"] = fieldNode.SelectSingleNode("V").InnerText;
                         lastRow["LOCATOR_FAMILY_ID"] = fieldNode.SelectSingleNode("V").InnerText;
                         lastRow["LOCATOR_DESCRIPTION"] = fieldNode.SelectSingleNode("V").InnerText;
                         continue;

                     case ("GAZOPS_EASTING"):
                         try
                         {
                             // A coordinate that does not parse is ignored and stays -1, so no
                             // point is made. LookupTag throws on the same input.
                             hx = Convert.ToDouble(fieldNode.SelectSingleNode("V").InnerText, CultureInfo.InvariantCulture);
                         }
                         catch (Exception) { }
                         continue;

                     case ("GAZOPS_NORTHING"):
                         try
                         {
                             hy = Convert.ToDouble(fieldNode.SelectSingleNode("V").InnerText, CultureInfo.InvariantCulture);
                         }
                         catch (Exception) { }
                         continue;
                 }





                //Make sure the column is in the data table
                if (!outTable.Columns.Contains(fieldNode.SelectSingleNode("N").InnerText))
                {
                    outTable.Columns.Add(fieldNode.SelectSingleNode("N").InnerText, typeof(String));
                }


                // Same rule as LookupTag: with a tp attribute the inner markup is kept, otherwise
                // the text.
                if (fieldNode.SelectSingleNode("V").Attributes.GetNamedItem("tp") == null)
                {
                    lastRow[fieldNode.SelectSingleNode("N").InnerText] = fieldNode.SelectSingleNode("V").InnerText;
                }
                else
                {
                    lastRow[fieldNode.SelectSingleNode("N").InnerText] = fieldNode.SelectSingleNode("V").InnerXml;
                }
            }

             //Add the point geometry
            if (hx != -1 && hy != -1)
            {
                // The point and a zero-size envelope are set only when both easting and northing
                // parsed.
                lastRow["LOCATOR_POINT"] = base.MakePoint(hx, hy);
                lastRow["LOCATOR_ENVELOPE"] = base.MakeEnvelope(hx,hy,hx,hy);
            }
            else
            {
                lastRow["LOCATOR_POINT"] = System.DBNull.Value;
                lastRow["LOCATOR_ENVELOPE"] = System.DBNull.Value;
            }

            // A full bounding box replaces the point envelope, with -1 again counting as missing.
            if (mnx != -1 && mny != -1 && mxx != -1 && mxy != -1)
                lastRow["LOCATOR_ENVELOPE"] = base.MakeEnvelope(mnx, mny, mxx, mxy);
            
            // One row is added even when the record has no POSTCODE field, so FetchRecord still
            // reports SingleRecord.
            outTable.Rows.Add(lastRow);

            return outTable;
        }

        public override MergeableResult MergeableGeocode(string inQuery, bool inUseFuzzySearch)
        {
            // This target produces no mergeable results. Each of the three mergeable operations
            // returns null.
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
        #endregion

    }
}
