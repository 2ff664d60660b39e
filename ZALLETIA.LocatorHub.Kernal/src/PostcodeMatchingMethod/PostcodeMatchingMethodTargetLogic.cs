using System;
using System.Collections.Generic;
using ZALLETIA.LocatorHub.Client;
using System.Data;
using ZALLETIA.LocatorHub.Framework.Text;
using ZALLETIA.LocatorHub.Kernal.Diagnostics;
using ZALLETIA.LocatorHub.DataManipulation;
using ZALLETIA.LocatorHub.Client.Configuration;

namespace ZALLETIA.LocatorHub.Kernal.PostcodeMatchingMethod
{
    /// <summary>
    /// Type of Target Created when the MatchingMethod is Postcode. This is functionality used for Finding Postcodes and returning
    /// the location, either as a point per record or as an average location.
    /// </summary>
    public class PostcodeMatchingMethodTargetLogic : TargetLogic
    {
        #region Private Properties

        /// <summary>
        /// Should Return the Average Coordinates of the Postcode
        /// </summary>
        private bool _AverageCoordinates = false;
        /// <summary>
        /// Support Fields that Should be returned if found
        /// Comma Sepearted
        /// </summary>
        private string _FieldsToReturn = string.Empty;
        /// <summary>
        /// Name of the Registration Table
        /// </summary>
        private string _RegistrationTable = string.Empty;
        /// <summary>
        /// Name of the Find Table
        /// </summary>
        private string _TableName = string.Empty;
        /// <summary>
        /// Name of the X (E) Coordinate
        /// </summary>
        private string _XColumnName = string.Empty;
        /// <summary>
        /// Name of the Y (N) Co-ordinate
        /// </summary>
        private string _YColumnName = string.Empty;
        /// <summary>
        /// Name of the Postcode Column
        /// </summary>
        private string _PostcodeColumnName = string.Empty;

        #endregion

        #region Constructor

        /// <summary>
        /// Construct the logic, by passing in all required parameters.
        /// </summary>
        /// <param name="inTableName">Name of Postcode Table</param>
        /// <param name="inAverageCoordinates">Should Return Centroid of Postcode</param>
        /// <param name="inXColumn">X (E) Coordinate Postcode Table</param>
        /// <param name="inYColumn">Y (N) Coordinate Postcode Table</param>
        /// <param name="inPostcodeColumn">Postcode Field</param>
        /// <param name="inFieldsToReturn">Fields that Should be Returned</param>
        public PostcodeMatchingMethodTargetLogic(string inTableName, bool inAverageCoordinates,
            string inXColumn, string inYColumn, string inPostcodeColumn, string inFieldsToReturn)
            : base()
        {
            _AverageCoordinates = inAverageCoordinates;
            _TableName = inTableName;
            _XColumnName = inXColumn;
            _YColumnName = inYColumn;
            _FieldsToReturn = inFieldsToReturn;
            _PostcodeColumnName = inPostcodeColumn;
        }

        /// <summary>
        /// Construct the logic, by passing in all required parameters. This overload
        /// allows you to specify a registration table.
        /// </summary>
        /// <param name="inTableName">Name of Postcode Table</param>
        /// <param name="inAverageCoordinates">Should Return Centroid of Postcode</param>
        /// <param name="inXColumn">X (E) Coordinate Postcode Table</param>
        /// <param name="inYColumn">Y (N) Coordinate Postcode Table</param>
        /// <param name="inPostcodeColumn">Postcode Field</param>
        /// <param name="inFieldsToReturn">Fields that Should be Returned</param>
        /// <param name="inRegistrationTable">Name of the Registration Table</param>
        public PostcodeMatchingMethodTargetLogic(string inTableName, bool inAverageCoordinates,
            string inXColumn, string inYColumn, string inPostcodeColumn, string inFieldsToReturn, string inRegistrationTable)
            : base()
        {
            _AverageCoordinates = inAverageCoordinates;
            _TableName = inTableName;
            _XColumnName = inXColumn;
            _YColumnName = inYColumn;
            _FieldsToReturn = inFieldsToReturn;
            _PostcodeColumnName = inPostcodeColumn;
            _RegistrationTable = inRegistrationTable;
        }

        #endregion

        #region Properties to Expose to Derived Classes

        /// <summary>
        /// Gets or Sets the Field to Support
        /// </summary>
        protected string FieldsToReturn
        {
            get { return _FieldsToReturn; }
            set { _FieldsToReturn = value; }
        }

        /// <summary>
        /// Gets or Sets the Table Name
        /// </summary>
        protected string TableName
        {
            get { return _TableName; }
            set { _TableName = value; }
        }

        /// <summary>
        /// Gets or Sets the Average Coordinates Option
        /// </summary>
        protected bool AverageCoordinates
        {
            get { return _AverageCoordinates; }
            set { _AverageCoordinates = value; }
        }

        /// <summary>
        /// Gets or Sets the XColumn
        /// </summary>
        protected string XColumnName
        {
            get { return _XColumnName; }
            set { _XColumnName = value; }
        }

        /// <summary>
        /// Gets or Sets the YColumn
        /// </summary>
        protected string YColumnName
        {
            get { return _YColumnName; }
            set { _YColumnName = value; }
        }

        /// <summary>
        /// GetsOr Sets the Postcode Column
        /// </summary>
        protected string PostcodeColumnName
        {
            get { return _PostcodeColumnName; }
            set { _PostcodeColumnName = value; }
        }

        #endregion

        #region Overridden Methods From TargetLogic

        /// <summary>
        /// See TargetLogic
        /// </summary>
        /// <param name="inConfiguration"></param>
        /// <param name="inCacheEngine"></param>
        /// <param name="inLastTrace"></param>
        /// <param name="inCancel"></param>
        public override void Init(PlugInProperties inConfiguration, ICacheProvider inCacheEngine, DiagnosticTrace inLastTrace, OperationCancelContext inCancel)
        {
            base.Init(inConfiguration, inCacheEngine, inLastTrace, inCancel);
        }

        /// <summary>
        /// See TargetLogic
        /// </summary>
        /// <param name="Query"></param>
        /// <param name="UseFuzzySearch"></param>
        /// <returns></returns>
        public override MatchResult Match(string Query, bool UseFuzzySearch, string PickedItem, string CacheID)
        {
            MatchResult lres = new MatchResult();

            // The length and word-count limits are checked on the trimmed text, but the lookup
            // below is given the untrimmed query, which it trims itself.
            string lsQuery = Query.Trim();
            if (lsQuery.Length > MaxQueryLength || TextAlgorithm.WordCount(lsQuery) > MaxNumberQueryWords)
            {
                lres.TypeOfResult = MatchResultCodes.NoMatchNoResult;
                return lres;
            }

            // Only exactly one row counts as a match. In averaged mode there is one row per
            // distinct postcode, so a query that yields two valid postcodes returns NoMatchNoResult here.
            DataTable ltable = this.LookupPostcode(Query);
            if (ltable.Rows.Count == 1)
            {
                lres.TypeOfResult = MatchResultCodes.SingleMatch;
                lres.MatchedRecordScore = 100;
                lres.MatchedRecord = this.ConvertDataTableToMatchedRecord(ltable);
                return lres;
            }
            else
            {
                lres.TypeOfResult = MatchResultCodes.NoMatchNoResult;
                return lres;
            }
        }

        /// <summary>
        /// See TargetLogic
        /// </summary>
        /// <param name="Query"></param>
        /// <param name="UseFuzzySearch"></param>
        /// <returns></returns>
        public override RectifyResult Rectify(string Query, bool UseFuzzySearch)
        {
            RectifyResult lres = new RectifyResult();

            string lsQuery = Query.Trim();
            if (lsQuery.Length > MaxQueryLength || TextAlgorithm.WordCount(lsQuery) > MaxNumberQueryWords)
            {
                lres.TypeOfResult = RectifyResultCodes.NoMatchNoResult;
                return lres;
            }
            DataTable ltable = this.LookupPostcode(Query);
            if (ltable.Rows.Count == 1)
            {
                lres.TypeOfResult = RectifyResultCodes.SingleMatch;
                lres.RectifyRecordScore = 100;
                lres.MatchedRecord = this.ConvertDataTableToMatchedRecord(ltable);
                return lres;
            }
            else
            {
                lres.TypeOfResult = RectifyResultCodes.NoMatchNoResult;
                return lres;
            }
        }

        /// <summary>
        /// See TargetLogic
        /// </summary>
        /// <param name="Query"></param>
        /// <param name="UseFuzzySearch"></param>
        /// <returns></returns>
        public override GeocodeResult Geocode(string Query, bool UseFuzzySearch)
        {
            GeocodeResult lres = new GeocodeResult();

            string lsQuery = Query.Trim();
            if (lsQuery.Length > MaxQueryLength || TextAlgorithm.WordCount(lsQuery) > MaxNumberQueryWords)
            {
                lres.TypeOfResult = GeoCodeResultCodes.NoMatchNoResult;
                return lres;
            }

            DataTable ltable = this.LookupPostcode(Query);
            // The point comes from the locator point column that LookupPostcode fills. That
            // column is only set when both X and Y were non-null, otherwise it holds DBNull and,
            // as in averaged mode, there is no location to return.
            if (ltable.Rows.Count == 1 && !ltable.Rows[0].IsNull(TargetLogic.Fields_LocatorPoint))
            {
                lres.TypeOfResult = GeoCodeResultCodes.GeocodeSuccessful;
                lres.GeocodedRecordScore = 100;
                lres.GeocodedLocation = (Point)(ltable.Rows[0][TargetLogic.Fields_LocatorPoint]);
                return lres;
            }
            else
            {
                lres.TypeOfResult = GeoCodeResultCodes.NoMatchNoResult;
                return lres;
            }
        }

        /// <summary>
        /// See TargetLogic
        /// </summary>
        /// <param name="Query"></param>
        /// <param name="UseFuzzySearch"></param>
        /// <returns></returns>
        public override MergeableResult MergeableGeocode(string Query, bool UseFuzzySearch)
        {
            MergeableResult lres = new MergeableResult();

            string lsQuery = Query.Trim();
            if (lsQuery.Length > MaxQueryLength || TextAlgorithm.WordCount(lsQuery) > MaxNumberQueryWords)
            {
                lres.TypeOfResult = MergeableResultCodes.NoMatchNoResult;
                return lres;
            }

            DataTable ltable = this.LookupPostcode(Query);
            // The mergeable conversion happens before the row count is tested, so the count below
            // is taken on the converted table.
            ltable = ConvertSimpleResultTableToMergeableTable(ltable);
            if (ltable.Rows.Count == 1)
            {
                lres.TypeOfResult = MergeableResultCodes.ReturnedMatchData;
                lres.TableData = this.ConvertDataTableToResultTable(ltable);
                return lres;
            }
            else
            {
                lres.TypeOfResult = MergeableResultCodes.NoMatchNoResult;
                return lres;
            }
        }

        /// <summary>
        /// See TargetLogic
        /// </summary>
        /// <param name="Query"></param>
        /// <param name="UseFuzzySearch"></param>
        /// <returns></returns>
        public override MergeableResult MergeableRectify(string Query, bool UseFuzzySearch)
        {
            MergeableResult lres = new MergeableResult();

            string lsQuery = Query.Trim();
            if (lsQuery.Length > MaxQueryLength || TextAlgorithm.WordCount(lsQuery) > MaxNumberQueryWords)
            {
                lres.TypeOfResult = MergeableResultCodes.NoMatchNoResult;
                return lres;
            }

            DataTable ltable = this.LookupPostcode(Query);
            ltable = ConvertSimpleResultTableToMergeableTable(ltable);
            if (ltable.Rows.Count == 1)
            {
                lres.TypeOfResult = MergeableResultCodes.ReturnedMatchData;
                lres.TableData = this.ConvertDataTableToResultTable(ltable);
                return lres;
            }
            else
            {
                lres.TypeOfResult = MergeableResultCodes.NoMatchNoResult;
                return lres;
            }
        }

        /// <summary>
        /// See TargetLogic
        /// </summary>
        /// <param name="Query"></param>
        /// <param name="UseFuzzySearch"></param>
        /// <returns></returns>
        public override MergeableResult MergeableMatch(string Query, bool UseFuzzySearch, string PickedItem, string CacheID, string PresentationStyle)
        {
            MergeableResult lres = new MergeableResult();

            string lsQuery = Query.Trim();
            if (lsQuery.Length > MaxQueryLength || TextAlgorithm.WordCount(lsQuery) > MaxNumberQueryWords)
            {
                lres.TypeOfResult = MergeableResultCodes.NoMatchNoResult;
                return lres;
            }

            DataTable ltable = this.LookupPostcode(Query);
            ltable = ConvertSimpleResultTableToMergeableTable(ltable);
            if (ltable.Rows.Count == 1)
            {
                lres.TypeOfResult = MergeableResultCodes.ReturnedMatchData;
                lres.TableData = this.ConvertDataTableToResultTable(ltable);
                return lres;
            }
            else
            {
                lres.TypeOfResult = MergeableResultCodes.NoMatchNoResult;
                return lres;
            }
        }

        /// <summary>
        /// Should return 60 (Village)
        /// </summary>
        /// <returns></returns>
        protected override int GetSimpleResolution()
        {
            // A postcode centroid is reported at resolution 60. LookupPostcode writes this onto
            // every row whose coordinates are present.
            return 60;//Village
        }

        /// <summary>
        /// This method reports the fields that are needed when doing a locate and fetch operation, in the case
        /// of postcode the returned single field is Postcode, in the case of address it is a projection of the 
        /// fields in the Address record that can be mapped into the standard LocatorHub format.
        /// </summary>
        /// <returns>List of Column Definitions Specifying Field Definitions. Additional columns may need
        /// to be specified if the search option is a non-address search (e.g. Postcode).</returns>
        public virtual List<LocatorColumn> TargetLocatorFields()
        {
            List<LocatorColumn> lfields = new List<LocatorColumn>();
            lfields.Add(new LocatorColumn("POSTCODE", LocatorColumnType.String));
            return lfields;
        }
        
        /// <summary>
        /// See TargetLogic, specifies registration table
        /// </summary>
        protected override string RegistrationTableName
        {
            get
            {
                return _RegistrationTable;
            }
        }

        /// <summary>
        /// Fetches the record or records
        /// </summary>
        /// <param name="recordId">ID</param>
        /// <returns>Table Containing Information for ID Specified.
        /// </returns>
        public override FetchRecordResult FetchRecord(string recordId, RecordIdentifierType recordIdType)
        {
            // This flag is set for the flat and fuzzy-flat request forms. It adds a constant score
            // column, and on zero rows it returns a "No Match" placeholder row instead of empty
            // table data.
            bool lbHullFundmentalSearch = false;
            if (recordIdType == RecordIdentifierType.LocatorId)
            {
                // Reserved record ids are only recognised when the id type is LocatorId. The same
                // text under another id type is looked up as a postcode.
                if (recordId == "$$_LOCATORHUB_REGISTRATION")
                {
                    return this.FetchDataSetRegistration();
                }
            }
            if (recordIdType == RecordIdentifierType.LocatorId)
            {
                if (recordId.StartsWith("$$_LOCATORHUB_FETCH_SCHEMA"))
                {
                    return FetchTargetSchema(TargetLocatorFields());
                }
            }

            string[] lParts;

            if (recordIdType == RecordIdentifierType.LocatorId)
            {
                if (recordId.StartsWith("$$_LOCATORHUB_FLAT") || recordId.StartsWith("$$_LOCATORHUB_FUZZY_FLAT"))
                {
                    lbHullFundmentalSearch = true;
                    // The expected form is "prefix:::postcode". Any other number of parts gives an
                    // empty id, and the lookup then finds no valid postcode, so the result is
                    // NoMatchNoResult.
                    lParts = recordId.Split(new string[] { ":::" }, StringSplitOptions.RemoveEmptyEntries);
                    if (lParts.Length == 2)
                    {
                        recordId = lParts[1];
                    }
                    else
                    {
                        recordId = string.Empty;
                    }
                }
            }

            DataTable ltable = this.LookupPostcode(recordId);
            if (lbHullFundmentalSearch)
            {
                // This is an expression column fixed at 100, so every returned row carries a full
                // score without any per-row assignment.
                ltable.Columns.Add(Fields_LocatorScore, typeof(int), "100");
            }
            
            FetchRecordResult lResult = new FetchRecordResult();
            if (ltable.Rows.Count == 1)
            {
                lResult.TableData = ConvertDataTableToResultTable(ltable);
                lResult.TypeOfResult = FetchRecordResultCodes.SingleRecord;
                return lResult;
            }
            else if (ltable.Rows.Count > 1)
            {
                lResult.TableData = ConvertDataTableToResultTable(ltable);
                lResult.TypeOfResult = FetchRecordResultCodes.ManyRecords;
                return lResult;
            }
            else
            {
                lResult.TypeOfResult = FetchRecordResultCodes.NoMatchNoResult;
                if (lbHullFundmentalSearch)
                {
                    DataTable ltable2 = DefaultLocatorTable();
                    DataRow lrow = ltable2.NewRow();
                    lrow[Fields_LocatorDescription] = "No Match";
                    ltable2.Rows.Add(lrow);
                    lResult.TableData = ConvertDataTableToResultTable(ltable2);
                }
                return lResult;
            }
        }
        
        #endregion

        #region Methods Shared with Post Code Matching method Cleansing logic

        /// <summary>
        /// Method to Find Postcode Co-ordinates
        /// </summary>
        /// <param name="inPostcode"></param>
        /// <returns></returns>
        protected virtual DataTable LookupPostcode(string inPostcode)
        {
            List<string> lpostcodeFields = new List<string>();
            DataTable userData = null;
            string sSQL = "";
            string lsPostcodeList = "";
            DataTable ltable = this.DefaultLocatorTable();

            // Upper-casing happens before the regex tests, whose patterns only accept capital
            // letters.
            inPostcode = inPostcode.ToUpper().Trim();
            inPostcode = TextAlgorithm.CleanForm(inPostcode);
            lpostcodeFields.Add(_XColumnName.ToUpper().Trim());
            lpostcodeFields.Add(_YColumnName.ToUpper().Trim());
            lpostcodeFields.Add(_PostcodeColumnName.ToUpper().Trim());
            // Extra fields are only selected per record. The averaged query groups by postcode and
            // can only return the aggregated X and Y plus the postcode.
            if (!_AverageCoordinates)
            {
                foreach (string lField in _FieldsToReturn.Split(','))
                {
                    // Blank entries and duplicates of the X, Y or postcode column are skipped, so
                    // "a,,A" adds one column, A.
                    if (!lpostcodeFields.Contains(lField.Trim().ToUpper()) && !string.IsNullOrEmpty(lField.Trim().ToUpper()))
                    {
                        lpostcodeFields.Add(lField.ToUpper().Trim());
                    }
                }
            }

            List<string> lPostCodeList = new List<string>();

            // Simple Regex Considerations 
            if (inPostcode.Length > 2 && inPostcode.Length < 5)
            {
                // Out Code Entered, Check if it is valid
                if (System.Text.RegularExpressions.Regex.IsMatch(inPostcode,
                    "[A-Z]{1,2}[0-9R][0-9A-Z]?"))
                {
                    lPostCodeList.Add("'" + inPostcode.Replace("'", "''") + "'");
                }
            }
            else
            {
                // Assume it is the full postcode, and test
                string[] lParts = inPostcode.Split(' ');
                // Each space-separated token is tried in turn, so a query containing several
                // postcodes can produce candidates for all of them.
                for (int i = 0; i < lParts.Length; i++)
                {
                    // First Check for a Out Code and an In Code Combined, as group

                    if ((i < (lParts.Length - 1)) &&
                        System.Text.RegularExpressions.Regex.IsMatch(lParts[i],
                                "^[A-Z][A-Z0-9][A-Z0-9]$|^[A-Z][A-Z][A-Z0-9][A-Za-z0-9]$|^[A-Z][A-Z0-9]$") &&
                        System.Text.RegularExpressions.Regex.IsMatch(lParts[i + 1], "^[0-9][A-Z][A-Z]$")
                        )
                    {
                        lPostCodeList.Add("'" + lParts[i] + " " + lParts[i + 1] + "'");
                        lPostCodeList.Add("'" + lParts[i] + "  " + lParts[i + 1] + "'");
                        lPostCodeList.Add("'" + lParts[i] + lParts[i + 1] + "'");
                    }

                    // Else Check if they match full or out code patterns

                    if (System.Text.RegularExpressions.Regex.IsMatch(lParts[i],
                            "^[A-Z][A-Z][A-Z0-9][A-Z0-9][0-9][A-Z][A-Z]$"))
                    {
                        lPostCodeList.Add("'" + lParts[i].Substring(0, 4) + " " + lParts[i].Substring(4, 3) + "'");
                        lPostCodeList.Add("'" + lParts[i].Substring(0, 4) + "  " + lParts[i].Substring(4, 3) + "'");
                        lPostCodeList.Add("'" + lParts[i] + "'");
                    }

                    else if (System.Text.RegularExpressions.Regex.IsMatch(lParts[i],
                        "^[A-Z][A-Z0-9][A-Z0-9][0-9][A-Z][A-Z]$"))
                    {
                        lPostCodeList.Add("'" + lParts[i].Substring(0, 3) + " " + lParts[i].Substring(3, 3) + "'");
                        lPostCodeList.Add("'" + lParts[i].Substring(0, 3) + "  " + lParts[i].Substring(3, 3) + "'");
                        lPostCodeList.Add("'" + lParts[i] + "'");
                    }

                    else if (System.Text.RegularExpressions.Regex.IsMatch(lParts[i],
                        "^[A-Z][A-Z0-9][0-9][A-Z][A-Z]$"))
                    {
                        lPostCodeList.Add("'" + lParts[i].Substring(0, 2) + " " + lParts[i].Substring(2, 3) + "'");
                        lPostCodeList.Add("'" + lParts[i].Substring(0, 2) + "  " + lParts[i].Substring(2, 3) + "'");
                        lPostCodeList.Add("'" + lParts[i] + "'");
                    }
                }
            }

            // An IN list must not be empty, so a placeholder that matches nothing is substituted.
            // The result is then zero rows rather than an SQL error.
            if (lPostCodeList.Count == 0)
            {
                // Add Invalid Postcode, so returns no matches.
                lPostCodeList.Add("'NOVALIDPOSTCODE_TT_TT_TT'");
            }

            // The tokens in the list were quoted without doubling apostrophes. This is only sound
            // because the patterns that produce them admit letters and digits only.
            this.ConnectedDatabase();
            lsPostcodeList = TextAlgorithm.CommaAppend(lPostCodeList.ToArray(), ",");

            if (!_AverageCoordinates)
            {
                // The column and table names come straight from configuration and are concatenated
                // into the SQL. The cached connection keys its cache on this exact SQL text.
                sSQL = "SELECT " + CommaAppendList(lpostcodeFields) + " FROM " + _TableName +
                    " WHERE " + _PostcodeColumnName + " IN (" + lsPostcodeList + ")";

                userData = this.CachingConnection.ExecuteDataTable(sSQL);
            }
            else
            {
                // Return The Average Co-ordinates Depending on The Query, Which Support returning unions of 
                // multiple postcodes.
                sSQL = "SELECT ROUND(AVG(" + _XColumnName.ToUpper().Trim() + "),1), " +
                    "ROUND(AVG(" + _YColumnName.ToUpper().Trim() + "),1), " + _PostcodeColumnName + " FROM " + 
                    _TableName + " WHERE " + _PostcodeColumnName + " IN (" + lsPostcodeList + ") GROUP BY " + _PostcodeColumnName;
                userData = CachingConnection.ExecuteDataTable(sSQL);

                // Change Field Names
                userData.Columns[0].ColumnName = _XColumnName.ToUpper().Trim();
                userData.Columns[1].ColumnName = _YColumnName.ToUpper().Trim();

                // Only the first row is checked for null averages. If it has one, the whole result
                // is dropped and the lookup reports no match.
                if (userData.Rows.Count > 0)
                {
                    if (userData.Rows[0].IsNull(0) || userData.Rows[0].IsNull(1))
                    {
                        userData = new DataTable(); // Force No Rows 
                    }
                }
            }

            // Every source column except X and Y is appended to the locator table. X and Y are
            // folded into the point and envelope instead.
            foreach (DataColumn lcol in userData.Columns)
            {
                // Assumption, X and Y are not going to be LocatorHub Fields, which mean they will not conflict
                // with Fields_LocatorPoint and Fields_LocatorEnvelope.
                if (lcol.ColumnName != _XColumnName.ToUpper() && lcol.ColumnName != _YColumnName.ToUpper())
                {
                    ltable.Columns.Add(lcol.ColumnName, lcol.DataType);
                }
            }
            
            // Rows are only copied when exactly one record matched. Zero or many matches return
            // the table with columns but no rows.
            if (userData.Rows.Count == 1)
            {
                foreach (DataRow r1 in userData.Rows)
                {
                    DataRow new_row1 = ltable.NewRow();
                    for (int i = 0; i < userData.Columns.Count; i++)
                    {
                        DataColumn cformat = userData.Columns[i];
                        if (cformat.ColumnName != _XColumnName.ToUpper() && cformat.ColumnName != _YColumnName.ToUpper())
                        {
                            new_row1[cformat.ColumnName] = r1[i];
                        }
                    }
                    if (!r1.IsNull(_XColumnName.ToUpper()) && !r1.IsNull(_YColumnName.ToUpper()))
                    {
                        // The envelope is degenerate: minimum and maximum are both the point.
                        // Missing coordinates set the resolution to 0 instead.
                        new_row1[Fields_LocatorPoint] = new Point(Convert.ToDouble(r1[_XColumnName.ToUpper()]), Convert.ToDouble(r1[_YColumnName.ToUpper()]));
                        new_row1[Fields_LocatorEnvelope] = new Envelope(Convert.ToDouble(r1[_XColumnName.ToUpper()]),
                            Convert.ToDouble(r1[_YColumnName.ToUpper()]), Convert.ToDouble(r1[_XColumnName.ToUpper()]),
                            Convert.ToDouble(r1[_YColumnName.ToUpper()]));
                        new_row1[Fields_Resolution] = GetSimpleResolution();
                    }
                    else
                    {
                        new_row1[Fields_Resolution] = 0;
                    }
                    // The postcode value serves as the description and as every identifier. This
                    // is how FetchRecord can look a record up again by its id.
                    new_row1[Fields_LocatorDescription] = r1[_PostcodeColumnName.ToUpper()];
                    new_row1[Fields_LocatorFamilyID] = r1[_PostcodeColumnName.ToUpper()];
                    new_row1[Fields_LocatorID] = r1[_PostcodeColumnName.ToUpper()];
                    new_row1[Fields_LocatorDataSetID] = r1[_PostcodeColumnName.ToUpper()];
                    new_row1[Fields_LocatorDataSetFamilyID] = r1[_PostcodeColumnName.ToUpper()];
                    ltable.Rows.Add(new_row1);
                }
                return ltable;
            }
            else
            {
                return ltable;
            }
        }

        /// <summary>
        /// Returns a Comma Appended List
        /// </summary>
        /// <param name="inValues">List Of Values to Comma Append</param>
        /// <returns>Comma Appended List</returns>
        protected string CommaAppendList(List<string> inValues)
        {
            // Null and empty entries are skipped, so no leading, trailing or doubled commas
            // appear.
            string lresult = "";
            foreach (string lval in inValues)
            {
                if (!string.IsNullOrEmpty(lval))
                {
                    if (lresult != "")
                    {
                        lresult += ",";
                    }
                    lresult += lval;
                }
            }

            return lresult;
        }

        #endregion
    }
}
