using System;
using System.Data;
using System.Collections.Generic;
using System.Collections;
using System.ComponentModel;
using System.Diagnostics;
using System.Reflection;
using ZALLETIA.LocatorHub.Client;
using ZALLETIA.LocatorHub.Client.Configuration;
using ZALLETIA.LocatorHub.Framework.Connectivity;
using ZALLETIA.LocatorHub.Framework.Text;
using ZALLETIA.LocatorHub.Kernal.Configuration;
using ZALLETIA.LocatorHub.Kernal.DataQuery;
using ZALLETIA.LocatorHub.Kernal.Diagnostics;
using System.Text;

namespace ZALLETIA.LocatorHub.Kernal
{
    public abstract partial class TargetLogic : IDisposable
    {

        private static TraceSource Log = new TraceSource("ZALLETIA.Locator.Trace");
        public const string Fields_LocatorScore = "LOCATOR_SCORE";
        public const string Fields_LocatorPosAccuracy = "LOCATOR_POSACC";
        public const string Fields_CoordinateSystem = "LOCATOR_COORDINATESYSTEM";
        public const string Fields_Resolution = "LOCATOR_RESOLUTION";
        public const string Fields_ReverseGeocodeDistance = "LH_REVERSEGEOCODE_DISTANCE";
        public const string Fields_ReverseGeocodeConfidence = "LH_REVERSEGEOCODE_CONFIDENCE";
        public const string Fields_LocatorEnvelope = "LOCATOR_ENVELOPE";
        public const string Fields_LocatorPoint = "LOCATOR_POINT";
        public const string Fields_LocatorDescription = "LOCATOR_DESCRIPTION";
        public const string Fields_LocatorFamilyID = "LOCATOR_FAMILY_ID";
        public const string Fields_LocatorID = "LOCATOR_ID";
        public const string Fields_LocatorDataSetID = "LOCATOR_DATASET_ID";
        public const string Fields_LocatorDataSetFamilyID = "LOCATOR_DATASET_FAMILY_ID";
        public const string Locator_NewLineSeparator = "|LOCATOR_SEPARATOR|";
        public const string Fields_InternalCacheID = "________LOCATOR_CACHEID";
        public const string Fields_DuplicatePreferenceInteger = "_____LOCATOR_DUPPREFERENCE";
        public const string Fields_InternalCurrentPickValue = "___LOCATOR__PICKVALUE";
        public const string Fields_InternalPickListLevel = "___LOCATOR__TYPEOFMATCH";
        public const string Fields_InternalPickListDefinition = "___LOCATOR__PICKLEVELDEF";

        private OperationCancelContext _Cancel;
        private DiagnosticTrace _LastTrace;
        private PlugInProperties _Configuration;
        private ICacheProvider _CacheEngine;

        private DataQueryAndCache _CachingConnection;
        private DataConnection _Conn;

        private Abbreviations _Abbreviations;
        private bool disposed;

        public abstract MatchResult Match(string inQuery, bool inUseFuzzySearch, string inPickedItem, string inCacheID);

        public abstract GeocodeResult Geocode(string inQuery, bool inUseFuzzySearch);

        public abstract FetchRecordResult FetchRecord(string inRecordId, RecordIdentifierType inRecordIdType);

        public abstract RectifyResult Rectify(string inQuery, bool inUseFuzzySearch);

        public virtual void Init(PlugInProperties inConfiguration, ICacheProvider inCacheEngine, DiagnosticTrace inTrace, OperationCancelContext inCancel)
        {
            this._Configuration = inConfiguration;
            this._CacheEngine = inCacheEngine;
            _LastTrace = inTrace;
            _Cancel = inCancel;
        }

        public abstract MergeableResult MergeableGeocode(string inQuery, bool inUseFuzzySearch);
        public abstract MergeableResult MergeableRectify(string inQuery, bool inUseFuzzySearch);
        public abstract MergeableResult MergeableMatch(string inQuery, bool inUseFuzzySearch, string inPickedItem, string inCacheID, string inPresentationStyle);

        /// <summary>
        /// Returns new match for targets that support it
        /// </summary>
        /// <param name="inQuery">
        /// input string to match against
        /// </param>
        /// <param name="inUseFuzzySearch">
        /// switch to use fuzzy search
        /// </param>
        /// <param name="inPickedItem">
        /// picking confitmation
        /// </param>
        /// <param name="inCacheID">
        /// Cache identifier
        /// </param>
        /// <returns></returns>
        public virtual MatchResult MatchNext(string inQuery, bool inUseFuzzySearch, string inPickedItem, string inCacheID)
        {
            // Returning null means this target has no next-match support.
            return null;
        }
        /// <summary>
        /// Performs Reverse Geocoding
        /// </summary>
        /// <param name="point">Point from which to reverse geocode</param>
        /// <param name="maximumSearchRadius">Maximum search radius from the point</param>
        /// <param name="distanceUnits">Units of the distance</param>
        /// <param name="maximumCount">Maximum records to return</param>
        /// <returns>ReverseGeocodingResult</returns>
        public virtual ReverseGeocodeResult ReverseGeocode(Point point, double maximumSearchRadius, DistanceUnits distanceUnits, int maximumCount)
        {
            // The base class reports reverse geocoding as unsupported. Targets override this,
            // typically with PerformReverseGeocode.
            ReverseGeocodeResult returnValue = new ReverseGeocodeResult();
            
            returnValue.TypeOfResult = ReverseGeocodeResultCodes.MethodNotSupported;

            return returnValue;

        }

        /// <summary>
        /// Easy access to the max query length constant of 40
        /// </summary>
        protected int MaxNumberQueryWords
        {
            get { return 40; }
        }

        /// <summary>
        /// Easy access to the max query length constant of 255 
        /// </summary>
        protected int MaxQueryLength
        {
            get
            {
                return 255;
            }
        }

        /// <summary>
        /// Constructs a LocatorHub Envelope type object from 4 known parameters
        /// </summary>
        /// <param name="minX">Minimum X</param>
        /// <param name="minY">Minimum Y</param>
        /// <param name="maxX">Maximum X</param>
        /// <param name="maxY">Maximum Y</param>
        /// <returns>Either an Envelope object or a DBNull object if any of the parameters are DBNull</returns>
        protected object MakeEnvelope(object minX, object minY, object maxX, object maxY)
        {
            // Any DBNull coordinate gives DBNull rather than a partial envelope, so the cell stays
            // null in result tables.
            if (minX == DBNull.Value || minY == DBNull.Value || maxX == DBNull.Value || maxY == DBNull.Value) return DBNull.Value;
            return new Envelope(Convert.ToDouble(minX), Convert.ToDouble(minY), Convert.ToDouble(maxX), Convert.ToDouble(maxY));
        }

        /// <summary>
        /// Constructs a LocatorHub Point type object from 2 known parameters
        /// </summary>
        /// <param name="X">X coordinate</param>
        /// <param name="Y">Y coordinate</param>
        /// <returns>Either a Point object or a DBNull object if any of the parameters are DBNull</returns>
        protected object MakePoint(object X, object Y)
        {
            if (X == DBNull.Value || Y == DBNull.Value) return DBNull.Value;
            return new Point(Convert.ToDouble(X), Convert.ToDouble(Y));
        }

        /// <summary>
        /// Defines and returns the default set of locator columns for a locator match record
        /// </summary>
        /// <returns>The default set of locator columns</returns>
        public List<LocatorColumn> DefaultLocatorFields()
        {
            List<LocatorColumn> cols = new List<LocatorColumn>();
            cols.Add(new LocatorColumn(Fields_LocatorEnvelope, LocatorColumnType.Envelope));
            cols.Add(new LocatorColumn(Fields_LocatorPoint, LocatorColumnType.Point));
            cols.Add(new LocatorColumn(Fields_LocatorDescription, LocatorColumnType.String));
            cols.Add(new LocatorColumn(Fields_LocatorFamilyID, LocatorColumnType.String));
            cols.Add(new LocatorColumn(Fields_LocatorID, LocatorColumnType.String));
            cols.Add(new LocatorColumn(Fields_LocatorDataSetID, LocatorColumnType.String));
            cols.Add(new LocatorColumn(Fields_LocatorDataSetFamilyID, LocatorColumnType.String));
            cols.Add(new LocatorColumn(Fields_Resolution, LocatorColumnType.Integer));
            return cols;
        }

        /// <summary>
        /// Converts a ResultTable returned by Fetch into a single LocatorMatchedRecord
        /// </summary>
        /// <param name="inTable"></param>
        /// <returns></returns>
        protected LocatorMatchedRecord ConvertFetchRecordToMatchedRecordResult(LocatorResultTable inTable)
        {
            LocatorMatchedRecord returnValue = new LocatorMatchedRecord(inTable.Columns.ToArray());
            for (int i = 0; i < inTable.Columns.Count; i++)
            {
                // Only the first row is copied, so the table must have at least one row.
                returnValue.SetValue(i, inTable.Rows[0][i]);
            }

            return returnValue;
        }

        /// <summary>
        /// Creates a new, empty DataTable with the default locator columns.
        /// </summary>
        /// <returns>A .NET DataTable with the default set of Locator Columns defined</returns>
        public DataTable DefaultLocatorTable()
        {
            DataTable returnValue = new DataTable();

            returnValue.Columns.Add(Fields_LocatorEnvelope, typeof(Envelope));
            returnValue.Columns.Add(Fields_LocatorPoint, typeof(Point));
            returnValue.Columns.Add(Fields_LocatorDescription, typeof(String));
            returnValue.Columns.Add(Fields_LocatorFamilyID, typeof(String));
            returnValue.Columns.Add(Fields_LocatorID, typeof(String));
            returnValue.Columns.Add(Fields_LocatorDataSetID, typeof(String));
            returnValue.Columns.Add(Fields_LocatorDataSetFamilyID, typeof(String));
            returnValue.Columns.Add(Fields_Resolution, typeof(Int32));

            return returnValue;
        }

        public DataTable DefaultLocatorMergeableTable(int picklevels)
        {
            DataTable returnValue = new DataTable();

            returnValue.Columns.Add(Fields_LocatorFamilyID, typeof(String));
            returnValue.Columns.Add(Fields_LocatorID, typeof(String));
            returnValue.Columns.Add(Fields_LocatorScore, typeof(double));
            returnValue.Columns.Add(Fields_LocatorPosAccuracy, typeof(double));
            returnValue.Columns.Add(Fields_Resolution, typeof(Int32));
            returnValue.Columns.Add(Fields_CoordinateSystem, typeof(Int32));
            returnValue.Columns.Add(Fields_LocatorPoint, typeof(Point));
            returnValue.Columns.Add(Fields_InternalPickListLevel, typeof(int));
            returnValue.Columns.Add(Fields_InternalCacheID, typeof(String));
            returnValue.Columns.Add(Fields_DuplicatePreferenceInteger, typeof(int));


            // Adds one definition column per pick level, numbered from 0. picklevels 3 gives
            // suffixes 0, 1 and 2, and zero or a negative value adds none.
            for (int i = 0; i <= picklevels - 1; i++)
            {
                returnValue.Columns.Add(Fields_InternalPickListDefinition + i.ToString(), typeof(String));
            }
            return returnValue;
        }

        /// <summary>
        /// By default, this function converts the simple table format to the "mergeable" table format, which
        /// adds and populates columns as necessary to allow a LocatorMatchedRecord to be converted to a mergeable
        /// hub result.  The default will add LOCATOR_SCORE and LOCATOR_COORDINATESYSTEM if they do not
        /// exist in the table format.
        /// 
        /// This function is intentially marked as virtual so that it can be overridden by providers that do not
        /// want the default simple->mergeable translation to occur.
        /// </summary>
        /// <param name="inResult">Result table returned by the find/fetch operation</param>
        /// <returns></returns>
        protected virtual DataTable ConvertSimpleResultTableToMergeableTable(DataTable inResult)
        {
            bool mustInitialiseScoreColumn = false;
            if (!inResult.Columns.Contains(Fields_LocatorScore))
            {
                inResult.Columns.Add(Fields_LocatorScore, typeof(double));
                mustInitialiseScoreColumn = true;
            }
            if (!inResult.Columns.Contains(Fields_CoordinateSystem))
            {
                inResult.Columns.Add(Fields_CoordinateSystem, typeof(int));
            }
            // Add table columns necessary for picking and then assign default values        
            inResult.Columns.Add(Fields_InternalCacheID, typeof(string));
            inResult.Columns.Add(Fields_InternalPickListLevel, typeof(int));
            inResult.Columns.Add(Fields_DuplicatePreferenceInteger, typeof(int));

            inResult.Columns[Fields_LocatorDescription].ColumnName = Fields_InternalPickListDefinition + "0";

            foreach (DataRow row in inResult.Rows)           
            {
                if (mustInitialiseScoreColumn)
                {
                    row[Fields_LocatorScore] = 100.0d;
                }

                row[Fields_InternalPickListLevel] = 0;
                row[Fields_InternalCacheID] = "";
                row[Fields_DuplicatePreferenceInteger] = 1;
                // Writing the resolution needs a LOCATOR_RESOLUTION column, which the default
                // table provides.
                row[Fields_Resolution] = GetSimpleResolution();
            }
            return inResult;
        }

        protected virtual int GetSimpleResolution()
        {
            return 0;
        }

        public LocatorMatchedRecord ConvertDataTableToMatchedRecord(DataTable dt)
        {

            LocatorMatchedRecord returnValue = new LocatorMatchedRecord(this.DefineLocatorColumnsFromTable(dt));
            for (int i = 0; i < dt.Columns.Count; i++)
            {
                // Reads only the first row and throws on an empty table.
                returnValue.SetValue(i, dt.Rows[0][i]);
            }
            return returnValue;
        }

        public LocatorMatchedRecord ConvertDataRowToMatchedRecord(DataRow dr)
        {
            LocatorMatchedRecord returnValue = new LocatorMatchedRecord(this.DefineLocatorColumnsFromTable(dr.Table));
            for (int i = 0; i < dr.Table.Columns.Count; i++)
            {
                returnValue.SetValue(i, dr[i]);
            }
            return returnValue;
        }

        public LocatorResultTable ConvertDataTableToResultTable(DataTable dt)
        {
            LocatorResultTable returnValue = new LocatorResultTable(this.DefineLocatorColumnsFromTable(dt));
			// This record is built but never filled or returned.
			LocatorMatchedRecord rec = new LocatorMatchedRecord(this.DefineLocatorColumnsFromTable(dt));
            
            foreach (DataRow row in dt.Rows)
            {
                LocatorResultRow row_ = returnValue.Rows.InsertNewRow();
                for (int i = 0; i < dt.Columns.Count; i++)
                {
                    row_.SetValue(i, row[i]);
                }
            }

            return returnValue;
        }

        private LocatorColumn[] DefineLocatorColumnsFromTable(DataTable inTable)
        {
            List<LocatorColumn> cols = new List<LocatorColumn>();

            foreach (DataColumn col in inTable.Columns)
            {
                LocatorColumn column = new LocatorColumn(col.ColumnName, MapLocatorType(col.DataType));
                cols.Add(column);
            }

            return cols.ToArray();
        }

        /// <summary>
        /// Types not listed map to Unknown. Boolean has no mapping here, although the copy code
        /// handles it.
        /// </summary>
        private LocatorColumnType MapLocatorType(Type inType)
        {
            if (inType == typeof(byte)) return LocatorColumnType.Byte;
            if (inType == typeof(byte[])) return LocatorColumnType.ByteArray;
            if (inType == typeof(char)) return LocatorColumnType.Char;
            if (inType == typeof(DateTime)) return LocatorColumnType.DateTime;
            if (inType == typeof(decimal)) return LocatorColumnType.Decimal;
            if (inType == typeof(double)) return LocatorColumnType.Double;
            if (inType == typeof(Envelope)) return LocatorColumnType.Envelope;
            if (inType == typeof(Int32)) return LocatorColumnType.Integer;
            if (inType == typeof(Int64)) return LocatorColumnType.Long;
            if (inType == typeof(Point)) return LocatorColumnType.Point;
            if (inType == typeof(short)) return LocatorColumnType.Short;
            if (inType == typeof(float)) return LocatorColumnType.Single;
            if (inType == typeof(string)) return LocatorColumnType.String;

            return LocatorColumnType.Unknown;
        }

        /// <summary>
        /// Returns the pick items ordered by descending score, then by description. When
        /// numericSort is true, numbers inside the description compare by value rather than as
        /// text. Lists of fewer than two items are returned as the same instance. Otherwise a new
        /// collection is returned, and the scores of the input items are rounded in place.
        /// </summary>
        public static PickItemCollection PickListSort(PickItemCollection pickList, bool numericSort)
        {
            // THis process creates a sorted list of the items in the Array "pickList" and returns a new array in the sorted order.

            if (pickList.Count < 2)
            {
                return pickList; // No need to sort
            }

            int entries = pickList.Count;
            // The first step is to create an array of strings to represent each array entry. We then sort thiose
            // strings and map the sorted to the original positions.
            string[] result = new string[entries];

            string[] split;
            int split_aLength = 0;
            int split_Entry = 0;
            int ResultCounter = 0;
            int DescriptionLoc = 0;
            StringBuilder Scorestring = new StringBuilder(256);
            string Numberstring;
            int index;
            int startout;
            int number;
            bool InAlpha;
            StringBuilder numsb;
            StringBuilder alphasb;
            int val, startAlpha;
            PickItemCollection returnPickList;


            for (index = 0; index < entries; index++)
            {
                Scorestring.Length = 0;
                // Rounding to two places first keeps the score*100 truncation stable, so 87.499999
                // and 87.5 produce the same key.
                pickList[index].Score = Math.Round(pickList[index].Score, 2);

                // Score is inverted so that higher scores sort first as text. A score of 87.5
                // gives 10000 - 8750 = "01250", and 100 gives "00000". A score above 100 would
                // make this negative and break the fixed width.
                Numberstring = string.Format("{0:D5}", (10000 - (int)(pickList[index].Score * 100)));
                Scorestring.Append(Numberstring);

                if (numericSort == true)
                { // Sort the item
                    split = pickList[index].Description.Split(' ');
                    split_aLength = split.Length;

                    for (split_Entry = 0; split_Entry < split_aLength; split_Entry++)
                    {
                        DescriptionLoc = 0;
                        // A whole-word number is zero-padded to ten digits so "9" sorts before
                        // "10" as text. "12 High St" becomes "~0000000012~High~St".
                        if (Int32.TryParse(split[split_Entry], out DescriptionLoc))
                        {
                            // Find the numeric and then pad the message so that all numerics are the same size
                            Scorestring.Append("~" + string.Format("{0:D10}", DescriptionLoc));
                        }
                        else if ((split[split_Entry] != "") && (Char.IsNumber(split[split_Entry][0])))
                        {
                            // There might be part numeric then part alpha make "fridge1" into "fridge val1"
                            InAlpha = false;
                            numsb = new StringBuilder(16);
                            alphasb = new StringBuilder(16);

                            numsb.Append(split[split_Entry][0]);
                            // Pad the number first then the alpha part. Put it in the same position as the
                            // corresponding alpha
                            for (startAlpha = 1; startAlpha < split[split_Entry].Length; startAlpha++)
                            {
                                if (Char.IsNumber(split[split_Entry][startAlpha]) & (InAlpha == false))
                                {
                                    numsb.Append(split[split_Entry][startAlpha]);
                                }
                                else
                                {
                                    alphasb.Append(split[split_Entry][startAlpha]);
                                    InAlpha = true;
                                }
                            }
                            val = 0;
                            if (Int32.TryParse(numsb.ToString(), out val))
                            {
                                Scorestring.Append("~" + string.Format("{0:D10}", val));
                            }
                            else // Can not find number, initialise with zeroes
                            {
                                // The leading digit run can fail to parse, for example when it
                                // overflows Int32. The word then sorts as if its number were zero.
                                Scorestring.Append("~" + "0000000000");
                            }
                            Scorestring.Append(alphasb.ToString());
                        }
                        else
                        {
                            Scorestring.Append("~" + split[split_Entry]);
                        }
                    }
                }
                else
                {
                    Scorestring.Append("~" + pickList[index].Description);
                }
                // Need to add the original pick list position as an entry at the end of the string so that we
                // can recover the original position
                Numberstring = string.Format("{0:D6}", index);
                Scorestring.Append("~" + Numberstring);


                result[index] = Scorestring.ToString();
            }

            // Array.Sort is not stable. Items whose keys are equal apart from the position suffix
            // may come back in any order relative to each other.
            Array.Sort(result, new PickStringComparer());
            // Now we need to unpack the sorted data back into an array of original addresses and return it
            returnPickList = new PickItemCollection();

            // We need maintain the original order

            startout = 0;
            for (ResultCounter = 0; ResultCounter < entries; ResultCounter++)
            {
                // The last "~" always precedes the position suffix. Text containing "~" earlier in
                // the key does not affect this lookup.
                startout = result[ResultCounter].LastIndexOf('~');
                number = Convert.ToInt32(result[ResultCounter].Substring(startout + 1));

                returnPickList.Add(pickList[number]);
            }

            return returnPickList;
        }



        /// <summary>
        /// Compares sort keys on everything before the last "~", so the trailing original position
        /// never affects the order.
        /// </summary>
        private class PickStringComparer : IComparer
        {
            #region IComparer Members

            /// <summary>
            /// Compares two sort keys, ignoring the trailing original position entry.
            /// </summary>
            /// <param name="x">The first value to compare</param>
            /// <param name="y">The second value to compare</param>
            /// <returns>Less than zero, zero or greater than zero, as for string.Compare</returns>
            public int Compare(object x, object y)
            {
                string Xsub = "";
                string Ysub = "";
                int LastDelimiter;

                string s1 = x as string;
                string s2 = y as string;

                LastDelimiter = s1.LastIndexOf('~');
                Xsub = s1.Substring(0, LastDelimiter);

                LastDelimiter = s2.LastIndexOf('~');
                Ysub = s2.Substring(0, LastDelimiter);
                return string.Compare(Xsub, Ysub);
            }

            #endregion
        }


        /// <summary>
        /// Easy access property to the associated cache [query] engine. By default, this returns
        /// a DataQueryAndCache over the connected database
        /// </summary>
        public virtual DataQueryAndCache CachingConnection
        {
            get
            {
                // Created lazily over ConnectedDatabase on first access. A value set through the
                // setter replaces this default.
                if (_CachingConnection == null)
                {
                    _CachingConnection = new DataQueryAndCache(this.ConnectedDatabase(), _LastTrace);
                }
                return _CachingConnection;
            }
            set
            {
                _CachingConnection = value;
            }

        }

        /// <summary>
        /// Returns a connection to the database identified by the current configuration.
        /// </summary>
        /// <returns>A DataConnection object to execute queries against</returns>
        public virtual DataConnection ConnectedDatabase()
        {
            if (_Conn == null)
            {
                if (_LastTrace != null)
                    _LastTrace.BeginOpenDatabase();

                try
                {
                    // We are expecting the target to contain a property with a DatabaseConnectionString
                    // attribute on it. This simple mechanism loops through all properties and picks out
                    // the first, if any, that have the attribute, and then takes the value of that
                    // property as the database connection.
                    String dconn = "";
                    Type propertiesType = CurrentConfiguration.GetType();
                    // Only the first property carrying the attribute is used, and only if its
                    // value is non-empty. A null property value throws from ToString. With no
                    // match, _Conn stays null and null is returned.
                    foreach (PropertyInfo inf in propertiesType.GetProperties())
                    {
                        // Get any custom attributes of type DatabaseConnectionString off of the property
                        Object[] databaseConnectionAttributeArrayList = inf.GetCustomAttributes(typeof(DatabaseConnectionStringAttribute), true);

                        // If we have any then this is the one we want to use.
                        for (int j = 0; j < databaseConnectionAttributeArrayList.Length; j++)
                        {
                            DatabaseConnectionStringAttribute databaseConnectionAttribute = (DatabaseConnectionStringAttribute)databaseConnectionAttributeArrayList[j];
                            dconn = inf.GetValue(CurrentConfiguration, null).ToString();
                            break;
                        }
                        if (dconn != "")
                            break;
                    }


                    if (!String.IsNullOrEmpty(dconn))
                    {
                        _Conn = DataConnection.OpenDatabaseConnection(dconn);
                        if (_LastTrace != null)
                            _LastTrace.EndOpenDatabase();
                    }
                }
                catch (Exception ex)
                {
                    if (_LastTrace != null)
                        _LastTrace.EndOpenDatabase();
                    throw ex;
                }
            }
            return _Conn;
        }

        public virtual Abbreviations LoadedAbbreviations()
        {
            // Built once and cached. With no attributed property, or an empty path, a default
            // Abbreviations is created instead.
            if (_Abbreviations == null)
            {
                // We are expecting the target to contain a property with an AbbeviationsFilePathAttribute
                // attribute on it. This simple mechanism loops through all properties and picks out
                // the first, if any, that have the attribute, and then takes the value of that
                // property as the path.
                String path = "";
                Type propertiesType = CurrentConfiguration.GetType();
                foreach (PropertyInfo inf in propertiesType.GetProperties())
                {
                    // Get any custom attributes of type AbbeviationsFilePathAttribute off of the property
                    Object[] pathAttributeObjectArray = inf.GetCustomAttributes(typeof(AbbeviationsFilePathAttribute), true);

                    // If we have any then this is the one we want to use.
                    for (int j = 0; j < pathAttributeObjectArray.Length; j++)
                    {
                        _ = (AbbeviationsFilePathAttribute)pathAttributeObjectArray[j];

                        path = inf.GetValue(CurrentConfiguration, null).ToString();

                        break;
                    }

                    if (path != "")
                        break;
                }


                if (path != "")
                {
                    _Abbreviations = new Abbreviations(path);
                }
                else
                {
                    _Abbreviations = new Abbreviations();
                }

            }
            return _Abbreviations;

        }

        /// <summary>
        /// Returns the current active configuration
        /// </summary>
        public PlugInProperties CurrentConfiguration
        {
            get { return _Configuration; }
        }

        /// <summary>
        /// Returns the current active cache provider
        /// </summary>
        public ICacheProvider CurrentCacheProvider
        {
            get { return _CacheEngine; }
        }

        public OperationCancelContext CancelContext
        {
            get { return _Cancel; }
        }

        public DiagnosticTrace LastTrace
        {
            get { return _LastTrace; }
        }

        #region IDisposable Members

        /// <summary>
        /// Disposes of any unmanaged resources associated with the target logic
        /// implementation
        /// </summary>
        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            // Dispose runs once. Close and Dispose errors are ignored, and the connection
            // reference is cleared either way. The caching connection is only dropped, not
            // disposed.
            if (!disposed)
            {
                this._CachingConnection = null;
                if (_Conn != null)
                {
                    try
                    {
                        this._Conn.InnerConnection.Close();
                        this._Conn.InnerConnection.Dispose();
                    }
                    catch (Exception)
                    {
                        /* best effort */
                    }
                    finally
                    {
                        _Conn = null;
                    }
                }

                this.disposed = true;
            }
        }
        #endregion

        protected virtual FetchRecordResult FetchDataSetRegistration()
        {
            FetchRecordResult returnResult = new FetchRecordResult();
            returnResult.TypeOfResult = FetchRecordResultCodes.GeneralErrorResult;

            // With no registration table name, the GeneralErrorResult is returned.
            if (!String.IsNullOrEmpty(this.RegistrationTableName))
            {
                //Execute the query
                DataTable rdt = this.ConnectedDatabase().ExecuteDataTable("SELECT * FROM " + this.RegistrationTableName);

                // Columns are checked only when rows exist. An empty table skips the check and is
                // reported as a multi-record result.
                if (rdt.Rows.Count > 0)
                {
                    // Check the structure of the returned table
                    if (!rdt.Columns.Contains("GAZ_NAME") ||
                        !rdt.Columns.Contains("GAZ_DESCRIPTION") ||
                        !rdt.Columns.Contains("GAZ_ID") ||
                        !rdt.Columns.Contains("CREATED_DATE") ||
                        !rdt.Columns.Contains("LAST_MODIFIED_DATE")
                        )
                    {
                        return returnResult;
                    }

                }


                // If the registration table is there and we have only one row in it, we are good to go
                if (rdt.Rows.Count == 1)
                {
                    returnResult.TableData = this.ConvertDataTableToResultTable(rdt);
                    returnResult.TypeOfResult = FetchRecordResultCodes.SingleRecord;

                    returnResult.ReturnedCoordinateSystem = -1;
                    returnResult.CoordinateSystemStatus = CoordinateProjectionStatus.Unknown;

                }
                else // No rows, or more than one row
                {
                    returnResult.TableData = this.ConvertDataTableToResultTable(rdt);
                    returnResult.TypeOfResult = FetchRecordResultCodes.ManyRecords;

                    returnResult.ReturnedCoordinateSystem = -1;
                    returnResult.CoordinateSystemStatus = CoordinateProjectionStatus.Unknown;
                }
            }

            return returnResult;
        }

        protected virtual string RegistrationTableName
        {
            get
            {
                return "";
            }
        }

        /// <summary>
        /// Returns a single all-null row whose columns are the default locator fields followed by
        /// targetCols. It describes the schema without real data.
        /// </summary>
        protected virtual FetchRecordResult FetchTargetSchema(List<LocatorColumn> targetCols)
        {
            FetchRecordResult returnResult = new FetchRecordResult();
            returnResult.TypeOfResult = FetchRecordResultCodes.GeneralErrorResult;

            // We always start with the default locator columns
            List<LocatorColumn> resultCols = DefaultLocatorFields();
            // And we add the target columns on the end
            resultCols.AddRange(targetCols);

            LocatorResultTable fakeTable = new LocatorResultTable(resultCols.ToArray());
            LocatorResultRow fakeRow = fakeTable.Rows.InsertNewRow();

            // Every cell is set explicitly so that the row holds a value for each column.
            for (int i = 0; i < resultCols.Count; i++)
            {
                fakeRow[resultCols[i].ColumnName] = null;
            }

            returnResult.TypeOfResult = FetchRecordResultCodes.SingleRecord;
            returnResult.TableData = fakeTable;

            return returnResult;
        }

        /// <summary>
        /// Called when a record is matched. The description generation code should be overriden
        /// </summary>
        /// <param name="inMatchedRecord">The matched record</param>
        /// <param name="inMultiLineSeparator">The multi-line separator that should be used to separate
        /// entries with each label</param>
        /// <returns></returns>
        protected virtual string GenerateFullRowDescription(DataRow inMatchedRecord, string inMultiLineSeparator)
        {
            return String.Empty;
        }

        /// <summary>
        /// Performs reverse geocoding
        /// </summary>
        /// <param name="point">Point from which to reverse geocode</param>
        /// <param name="maximumSearchRadius">Maximum search radius from the point</param>
        /// <param name="distanceUnits">Units of the distance</param>
        /// <param name="maximumCount">Maximum records to return</param>
        /// <returns>ReverseGeocodingResult</returns>
        public ReverseGeocodeResult PerformReverseGeocode(Point point, double maximumSearchRadius, DistanceUnits distanceUnits, int maximumCount)
        {
            ReverseGeocodeResult returnResult = new ReverseGeocodeResult(ReverseGeocodeResultCodes.GeneralErrorResult);
            ReverseGeocodeLimit broadestLimitEncountered = ReverseGeocodeLimit.NotApplicable;


            // Check distance
            if (maximumSearchRadius > 1000)
            {
                // Limit exceeded
                maximumSearchRadius = 1000;
                broadestLimitEncountered = ReverseGeocodeLimit.LocatorMaximumSearchRadius;
            }

            // Check count
            if (maximumCount > 500)
            {
                maximumCount = 500;
                broadestLimitEncountered = ReverseGeocodeLimit.LocatorMaximumCount;
            }

            DataConnection conn = ConnectedDatabase();

            // Query more rows than requested in order to detect duplicate locations
            int queryCount = Math.Max(maximumCount + 1, RadiusLimit);

            DataTable queryResultRows = PerformReverseGeocodeQuery(point, maximumSearchRadius, conn, queryCount);


            // With no rows, the GeneralErrorResult created above is returned unchanged.
            if (queryResultRows.Rows.Count > 0)
            {
                bool requiresExpansion = false;
                returnResult = CreateReverseGeocodeResultFromDatatable(maximumSearchRadius, maximumCount, queryCount, broadestLimitEncountered, queryResultRows, out requiresExpansion);

                // Expansion is needed only when every fetched row past maximumCount shares the
                // last returned location. In that case a separate count query finds how many
                // records sit there in total.
                if (requiresExpansion)
                {
                    returnResult.DuplicateLocationsMaximumEnclosingCount = CalculateEnclosingCountForDuplicateLocations(returnResult);

                }
            }


            return returnResult;
        }

        protected virtual DataTable PerformReverseGeocodeQuery(Point point, double maximumSearchRadius, DataConnection conn, int queryCount)
        {
            double minx = point.X - maximumSearchRadius;
            double miny = point.Y - maximumSearchRadius;
            double maxx = point.X + maximumSearchRadius;
            double maxy = point.Y + maximumSearchRadius;

            string query = CreateReverseGeocodeQuery(queryCount);
            // The bounding box lets the query use an index. The squared radius is passed so the
            // query can compare squared distances without a square root.
            return conn.ExecuteDataTable(query, point.X, point.Y, minx, miny, maxx, maxy, maximumSearchRadius * maximumSearchRadius);
        }

        private MergeParameters _MergeParameters;

        /// <summary>
        /// Allows keeping track of merge parameters used by Locator Hub
        /// </summary>
        public MergeParameters MergeParameters
        {
            get { return _MergeParameters; }
            set { _MergeParameters = value; }
        }

        /// <summary>
        /// Calculates the number of rows within the duplicate tolerance of the last row of the result to be used for duplicate location detection below     
        /// </summary>
        /// <param name="reverseGeocodeResult"></param>
        /// <returns></returns>
        protected virtual int CalculateEnclosingCountForDuplicateLocations(ReverseGeocodeResult reverseGeocodeResult)
        {
            int returnValue = 0;
            LocatorResultTable table = reverseGeocodeResult.TableData;

            // Count further records near the last point returned, excluding those already returned
            StringBuilder filter = new StringBuilder(string.Format("AND B.{0} NOT IN ('{1}'", FamilyIdFieldName, Convert.ToString(table.Rows[0][Fields_LocatorFamilyID]).Replace("'", "''")));
            for (int index = 1; index < table.Rows.Count; index++)
            {
                filter.AppendFormat(",'{0}'", Convert.ToString(table.Rows[index][Fields_LocatorFamilyID]).Replace("'", "''"));
            }
            filter.Append(") ");

            Point lastPoint = table.Rows[table.Rows.Count - 1][Fields_LocatorPoint] as Point;

            string query = CreateEnclosingCountQuery(filter.ToString());

            DataConnection conn = ConnectedDatabase();
            // Counts records inside a square of side 2*DuplicateTolerance centred on the last
            // returned point. It is a box test, not a radius test.
            DataTable queryResultRows = conn.ExecuteDataTable(query, lastPoint.X - DuplicateTolerance, lastPoint.Y - DuplicateTolerance, lastPoint.X + DuplicateTolerance, lastPoint.Y + DuplicateTolerance);
            int count = 0;
            Int32.TryParse(queryResultRows.Rows[0]["Count"].ToString(), out count);
            // The total is the returned rows plus the extra records at that location. If Count
            // does not parse, it adds zero.
            returnValue = table.Rows.Count + count;
            return returnValue;
        }

        /// <summary>
        /// Defaults to FAMILY_ID, override in the implementation to change
        /// </summary>
        protected virtual string FamilyIdFieldName
        {
            get { return "FAMILY_ID"; }
        }

        /// <summary>
        /// This is the number of rows set ahead to scan
        /// </summary>
        protected virtual int RadiusLimit
        {
            get { return 100; }
        }

        /// <summary>
        /// Duplicate location tolerance
        /// </summary>
        protected virtual double DuplicateTolerance
        {
            get { return 0.1; }
        }

        /// <summary>
        /// Rows up to maximumCount go into the result. The later rows are only examined to see
        /// whether they sit within DuplicateTolerance of the last returned point. requiresExpansion
        /// is set to true when the fetched rows ran out while still at that point, so the duplicate
        /// group may be larger than the query returned.
        /// </summary>
        protected virtual ReverseGeocodeResult CreateReverseGeocodeResultFromDatatable(double maximumSearchRadius, int maximumCount, int queryCount, ReverseGeocodeLimit limit, DataTable dataTable, out bool requiresExpansion)
        {
            LocatorResultTable locatorResultsTable = new LocatorResultTable(new List<LocatorColumn>(ReverseGeocodeColumnsDictionary.Values).ToArray());
            ReverseGeocodeResult returnResult = new ReverseGeocodeResult(ReverseGeocodeResultCodes.Successful, locatorResultsTable, limit);
            requiresExpansion = false;
            bool foundDuplicateWithinTolerance = false;
            int rowCounter = 0;

            // Starts at the origin. It is overwritten by the first row, because at least one row
            // is always within maximumCount when maximumCount is at least 1.
            Point previousPoint = new Point(0, 0);  // This variable is used to calculate duplicates later on

            // family id, distance
            Dictionary<string, double> idDistance = new Dictionary<string, double>();

            foreach (DataRow dataRow in dataTable.Rows)
            {
                ++rowCounter;

                double distance = this.GetReverseGeocodeDistanceFromDataRow(dataRow);
                Point point = new Point(Convert.ToDouble(dataRow["X"]), Convert.ToDouble(dataRow["Y"]));
                string familyId = Convert.ToString(dataRow[Fields_LocatorFamilyID]);
                // Only the first distance seen for a family id is kept. Rows arrive ordered by the
                // query, so a later duplicate does not change that family's confidence.
                if (!idDistance.ContainsKey(familyId))
                {
                    idDistance.Add(familyId, distance);
                }

                // Sually we should never exceed the maximum number of points that are to be returned by the architecture.
                // However, if a user sets maximum count to 500, we would ideally like to process 500 for the result set and 
                // check 501 for duplicates. This obviously requires the query to return more results than we are willing to 
                // process to ensure we don't miss a duplicate over the 500 limit (50 out of 550 dups not detected / returned)
                if (rowCounter <= maximumCount)
                {
                    // We always just add all points within 'maximumCount' as the result set
                    this.AddReverseGeocodeToResultsTable(locatorResultsTable, dataTable.Columns, dataRow, distance);
                    // We always set the current point as previous point that was last pointed added to the result set
                    previousPoint = point;
                }
                else
                {
                    // When we exceed maximumCount, we check for duplicates against previous point 
                    // if there is a further point(s) (we exceeded 'maximumCount') and on beyond row count (exceeded maximumCount) &&
                    // it has different coordinates from the previously seen point
                    if (!foundDuplicateWithinTolerance && (Math.Abs(point.X - previousPoint.X) > DuplicateTolerance || Math.Abs(point.Y - previousPoint.Y) > DuplicateTolerance))
                    {
                        // Set only when at least one duplicate row came between maximumCount and
                        // this distinct row. With maximumCount 5 and a distinct row at row 8, the
                        // count is 7.
                        if (maximumCount < rowCounter - 1)
                        {
                            // The DuplicateLocationsMaximumEnclosingCount part of the result returns the total number of rows that are within tolerance
                            // of the final address                                                                        
                            returnResult.DuplicateLocationsMaximumEnclosingCount = rowCounter - 1;
                        }

                        // We don't need to scan further - early termination
                        requiresExpansion = false;

                        // Ensure no further records are checked. (We know we don't need to check any further)
                        foundDuplicateWithinTolerance = true;
                    }
                    else if (!requiresExpansion && !foundDuplicateWithinTolerance)
                    {
                        // If we found duplicate points starting at maximumCount row count and we didn't go beyond it, the maximum count query has more rows than we wish
                        requiresExpansion = true;
                    }
                }
            }

            // if we exceeded our row count and the row count has duplicate points, find a total duplicate count, based on previously known point before exceeding our max
            if (requiresExpansion && rowCounter > maximumCount && rowCounter < queryCount)
            {
                returnResult.DuplicateLocationsMaximumEnclosingCount = rowCounter;
                requiresExpansion = false;
            }


            PopulateReverseGeocodeConfidenceScores(locatorResultsTable, idDistance, maximumSearchRadius);

            return returnResult;
        }

        protected virtual double GetReverseGeocodeDistanceFromDataRow(DataRow dataRow)
        {
            return ReverseGeocoding.ReadDistance(dataRow);
        }

        /// <summary>
        /// Adds one row to reverse geocoding results table.
        /// </summary>
        /// <param name="locatorResultsTable">Destination table to get the new row from</param>
        /// <param name="dataColumns">Source columns to merge</param>
        /// <param name="dataRow">Source row to merge</param>
        /// <param name="distance">Distance in units</param>
        /// <returns>Returns newly created result table row</returns>
        protected virtual LocatorResultRow AddReverseGeocodeToResultsTable(LocatorResultTable locatorResultsTable, DataColumnCollection dataColumns, DataRow dataRow, double distance)
        {
            LocatorResultRow locatorResultRow = locatorResultsTable.Rows.InsertNewRow();

            foreach (DataColumn dataColumn in dataColumns)
            {
                // Listed source columns are skipped before the lookup. Any other column without a
                // matching output column throws.
                if (this.ReverseGeocodeFieldsNotCopiedToResults.Contains(dataColumn.ColumnName))
                {
                    continue;
                }

                if (!this.TryCopyColumnContents(this.ReverseGeocodeColumnsDictionary, dataRow, locatorResultRow, dataColumn))
                {
                    throw new InvalidOperationException(string.Format("Matching Column '{0}' not found", dataColumn.ColumnName));
                }
            }

            this.PopulateStandardLocatorColumns(dataRow, locatorResultRow);
            locatorResultRow[Fields_ReverseGeocodeDistance] = distance;

            return locatorResultRow;
        }

        protected virtual List<string> ReverseGeocodeFieldsNotCopiedToResults
        {
            get
            {
                return new List<string>();
            }
        }

        protected virtual void PopulateStandardLocatorColumns(DataRow dataRow, LocatorResultRow locatorResultRow)
        {
            // A missing X or Y gives DBNull for both point and envelope. The envelope is the
            // degenerate box at the point.
            locatorResultRow[Fields_LocatorPoint] = dataRow.IsNull("X") || dataRow.IsNull("Y") ? (object)DBNull.Value : (object)new Point(Convert.ToDouble(dataRow["X"]), Convert.ToDouble(dataRow["Y"]));
            locatorResultRow[Fields_LocatorEnvelope] = dataRow.IsNull("X") || dataRow.IsNull("Y") ? (object)DBNull.Value : (object)new Envelope(Convert.ToDouble(dataRow["X"]), Convert.ToDouble(dataRow["Y"]), Convert.ToDouble(dataRow["X"]), Convert.ToDouble(dataRow["Y"]));
            locatorResultRow[Fields_LocatorDescription] = this.GenerateFullRowDescription(dataRow, Locator_NewLineSeparator);
            locatorResultRow[Fields_Resolution] = this.GetResolutionFromDataRow(dataRow);
        }

        private static void PopulateReverseGeocodeConfidenceScores(LocatorResultTable locatorResultsTable, Dictionary<string, double> idDistance, double maximumSearchRadius)
        {
            // Populate Confidence values
            string familyId = string.Empty;
            double confidence = 0;
            Dictionary<string, double> confidenceValues = ReverseGeocoding.CalculateConfidences(idDistance, maximumSearchRadius);

            for (int rowNumber = 0; rowNumber < locatorResultsTable.Rows.Count; rowNumber++)
            {
                familyId = locatorResultsTable.Rows[rowNumber].GetValue(Fields_LocatorFamilyID).ToString();
                if (confidenceValues.ContainsKey(familyId))
                {
                    confidence = confidenceValues[familyId];
                    // Confidence is truncated to int, not rounded. Rows whose family id has no
                    // computed confidence keep the cell unset.
                    locatorResultsTable.Rows[rowNumber].SetValue(Fields_ReverseGeocodeConfidence, (int)confidence);
                }
            }
        }

        /// <summary>
        /// Copies column data, if column is part of the out put.
        /// </summary>
        /// <param name="columnsDictionary">Columns used in the result</param>
        /// <param name="dataRow">Source data row from where to copy data</param>
        /// <param name="locatorResultRow">Result row where data should be copied to</param>
        /// <param name="dataColumn">Data column to work with</param>
        /// <returns>Returns true if value set, false if column wasn't in the out put columns</returns>
        protected virtual bool TryCopyColumnContents(Dictionary<string, LocatorColumn> columnsDictionary, DataRow dataRow, LocatorResultRow locatorResultRow, DataColumn dataColumn)
        {
            bool columnFound = false;

            LocatorColumn column = null;
            string columnName = dataColumn.ColumnName;

            // Translate the column name if possible
            columnName = this.TranslateShortenedColumnNames(columnName);

            if (columnsDictionary.TryGetValue(columnName, out column))
            {
                // A null source value counts as found and leaves the result cell unset. A non-null
                // Decimal, Byte, Char or Blob value returns false, and the caller then throws.
                if (!dataRow.IsNull(dataColumn))
                {
                    switch (column.ColumnType)
                    {
                        case LocatorColumnType.Integer:
                            locatorResultRow[column.ColumnName] = this.SafeCastInt(dataRow[dataColumn]);
                            columnFound = true;
                            break;

                        case LocatorColumnType.Long:
                            locatorResultRow[column.ColumnName] = this.SafeCastLong(dataRow[dataColumn]);
                            columnFound = true;
                            break;

                        case LocatorColumnType.Decimal:
                            break;

                        case LocatorColumnType.Double:
                            locatorResultRow[column.ColumnName] = Convert.ToDouble(dataRow[dataColumn]);
                            columnFound = true;
                            break;

                        case LocatorColumnType.DateTime:
                            locatorResultRow[column.ColumnName] = this.SafeCastDate(dataRow[dataColumn]);
                            columnFound = true;
                            break;

                        case LocatorColumnType.String:
                            locatorResultRow[column.ColumnName] = dataRow[dataColumn].ToString();
                            columnFound = true;
                            break;

                        case LocatorColumnType.Boolean:
                            locatorResultRow[column.ColumnName] = Convert.ToBoolean(dataRow[dataColumn]);
                            columnFound = true;
                            break;

                        case LocatorColumnType.Byte:
                            // Can't do byte out of the box because the DataColumn might not be Byte after all
                            break;

                        case LocatorColumnType.Char:
                            // Can't do char out of the box because the DataColumn might not be Char after all
                            break;

                        case LocatorColumnType.ByteArray:
                            // Can't do blob out of the box because the DataColumn might not be Blob after all
                            break;

                        default:
                            break;
                    }
                }
                else
                {
                    columnFound = true;
                }
            }

            return columnFound;
        }

        protected object SafeCastInt(object value)
        {
            if (value == DBNull.Value)
                return DBNull.Value;

            return Convert.ToInt32(value);
        }

        protected object SafeCastLong(object value)
        {
            if (value == DBNull.Value)
                return DBNull.Value;

            return Convert.ToInt64(value);
        }

        protected object SafeCastDate(object value)
        {
            if (value == null)
                return DBNull.Value;

            if (value == DBNull.Value)
                return DBNull.Value;

            // SQLite stores these dates as tick counts, so the stored long is rebuilt into a
            // DateTime. Other connections return the value as is.
            if (this.ConnectedDatabase().TypeOfConnection == ConnectionType.SqlLite)
                return new DateTime(Convert.ToInt64(value));

            return value;
        }

        protected virtual string TranslateShortenedColumnNames(string columnName)
        {
            return columnName;
        }

        protected static Dictionary<string, LocatorColumn> CreateLocatorFieldsDictionary(List<LocatorColumn> list)
        {
            Dictionary<string, LocatorColumn> locatorFieldsDictionary = new Dictionary<string, LocatorColumn>();
            TargetLogic.AddFromList(locatorFieldsDictionary, list);
            return locatorFieldsDictionary;
        }

        protected static void AddFromList(Dictionary<string, LocatorColumn> dictionary, List<LocatorColumn> cols)
        {
            foreach (LocatorColumn col in cols)
            {
                // Dictionary.Add throws on a duplicate column name, so each list must hold unique
                // names.
                dictionary.Add(col.ColumnName, col);
            }
        }
    }
}
