using System;
using System.IO;
using System.Xml.Serialization;
using System.Diagnostics;
using ZALLETIA.LocatorHub.Client.Hub;
using ZALLETIA.LocatorHub.Client.Configuration;

namespace ZALLETIA.LocatorHub.Client
{
    //Made the class that uses a resource (in this case ILocator) dispose of it
    //http://msdn.microsoft.com/en-us/library/b1yfkh5e.aspx
    //http://stackoverflow.com/questions/33199/what-is-the-proper-way-to-implement-idisposable-on-a-base-class-whose-subclasses

    /// <summary>
    /// Represents a Locator. This class is automatically configured at creation based on the Locator configuraion within the application configuration.
    /// </summary>
    public class Locator : ILocator, IDisposable
    {
        #region private fields to support the public interface

        /// <summary>
        /// Set only when the locator runs as a loaded plug-in; every public call forwards to it
        /// when it is non-null and uses the hub web service otherwise.
        /// </summary>
        private ILocator _Locator;
        /// <summary>
        /// Set only for the hub connection; it stays null for plug-in locators, so the hub branches
        /// rely on _Locator being null.
        /// </summary>
        private ZALLETIA.LocatorHub.Client.Hub.LocatorHub _WebLocator;

        //internal fields to use if the locator object needs to be reinstantiated.
        private string _TokenUsername;
        /// <summary>
        /// Kept so a fresh token can be requested before every hub call instead of reusing one that
        /// may expire.
        /// </summary>
        private string _TokenPassword;
        private string _TokenUrl;
        private bool _NeedsToken;
        /// <summary>
        /// The service URL without a token; each call rebuilds the request URL from it so tokens
        /// never pile up in the query string.
        /// </summary>
        private string _BaseUrl;

        private string _LocatorID;
        /// <summary>
        /// Never assigned in this class, so Dispose only releases it if it was set elsewhere and
        /// _DisposeCacheProvider is true.
        /// </summary>
        private ICacheProvider _CacheProvider;

        //flag to control whether the converter should be allowed to dispose.
        //Hub set to false.
        internal bool _DisposeCacheProvider;

        /// <summary>
        /// Used only to reproject hub results; when null, results come back in whatever system the
        /// hub returned.
        /// </summary>
        ICoordinateConversion _Coordinate;

        //Hub set to false
        internal bool _DisposeCoordinateProvider;

        #endregion

        #region IDisposable Members

        /// <summary>
        /// Defaults to true so hub locators built without an explicit setting use the binary,
        /// compressed calls.
        /// </summary>
        private bool _UseWireCompression = true;

        private static TraceSource Log = new System.Diagnostics.TraceSource("ZALLETIA.Locator.Trace");

        #endregion

        //internal use - configuration driven
        internal Locator(LocatorConfig inConfig, ICacheProvider inCacheMechanism, ICoordinateConversion inCoordinateConversionMechanism)
        {
            // A Type connection loads the plug-in in-process; any other connection type goes to
            // the hub web service.
            if (inConfig.TypeOfConnection == TypeOfLocatorConnection.DirectConnect)
            {
                TypeLoadDefinition loadDef = new TypeLoadDefinition(inConfig.AssemblyFolder, inConfig.AssemblyName, inConfig.TypeName);

                // The argument order (plug-in properties, coordinate conversion, cache) must match
                // a constructor on the plug-in type or instantiation fails.
                _Locator = (ILocator)loadDef.InstantiateType( new object[] { inConfig.PlugInSpecificProperties, inCoordinateConversionMechanism, inCacheMechanism} );
            }
            else
            {
                _WebLocator = new ZALLETIA.LocatorHub.Client.Hub.LocatorHub();
                _UseWireCompression = inConfig.UseWireCompression;
                _LocatorID = inConfig.RemoteLocatorId;
                _WebLocator.Url = inConfig.Url;

                switch (inConfig.TypeOfAuthentication)
                {
                    case AuthenticationMode.Token:

                        // Kept apart from _WebLocator.Url because every call overwrites that URL
                        // with a token appended.
                        _BaseUrl = inConfig.Url;

                        _NeedsToken = true;
                        _TokenUsername = inConfig.Username;
                        _TokenPassword = inConfig.Password;

                        //They specified their own token service URL, use that
                        if (!String.IsNullOrEmpty(inConfig.TokenUrl))
                        {
                            _TokenUrl = inConfig.TokenUrl;
                        }
                        else //apply convention to work ot what token url will be
                        {
                            // With no TokenUrl configured, the token endpoint is derived from the
                            // service URL.
                            _TokenUrl = HubInformation.ConstructTokenUrlFromServiceUrl(inConfig.Url);
                        }

                        break;
                    case AuthenticationMode.Windows:
                        {
                            System.Net.NetworkCredential newCredential;

                            string[] credPieces = inConfig.Username.Split(('\\'));

                            if (credPieces.Length == 1 )
                            { newCredential = new System.Net.NetworkCredential(credPieces[0], inConfig.Password); }
                            else
                            { newCredential = new System.Net.NetworkCredential(credPieces[1], inConfig.Password, credPieces[0]); }

                            _WebLocator.Credentials = newCredential;
                            break;
                        }
                    case AuthenticationMode.CurrentWindows:
                        // Sends the credentials of the process or impersonated user rather than
                        // configured ones.
                        _WebLocator.Credentials = System.Net.CredentialCache.DefaultCredentials;
                        break;
                    default:
                        //they don't want any authentication - do nothing
                        break;
                }

                // Only the hub path keeps the conversion object, because a plug-in receives it at
                // construction and projects its own results.
                _Coordinate = inCoordinateConversionMechanism;
            }


        }

        //internal use - plugin driven
        internal Locator(ILocator instantiatedLocator)
        {
            // Wraps a plug-in the caller has already built; there is no hub connection, token or
            // coordinate conversion.
            _Locator = instantiatedLocator;
        }

        //internal use - web driven, no local effects
        internal Locator(string inWebURL, string inLocatorId, bool inUseWireCompression)
        {
            // No authentication and no coordinate conversion, so hub results are returned without
            // reprojection.
            _WebLocator = new ZALLETIA.LocatorHub.Client.Hub.LocatorHub();
            _WebLocator.Url = inWebURL;
            _LocatorID = inLocatorId;
            _UseWireCompression = inUseWireCompression;
        }

        /// <summary>
        /// The same authentication rules as the configuration-driven constructor, with the settings
        /// passed in directly.
        /// </summary>
        internal Locator(string inWebURL, string inLocatorId, bool inUseWireCompression, ICoordinateConversion inLocalCoordinateConversion, string username, string password, ZALLETIA.LocatorHub.Client.Configuration.AuthenticationMode authenticationMode, string inTokenUrl)
        {
            _WebLocator = new ZALLETIA.LocatorHub.Client.Hub.LocatorHub();
            _UseWireCompression = inUseWireCompression;
            _LocatorID = inLocatorId;
            _WebLocator.Url = inWebURL;
            _Coordinate = inLocalCoordinateConversion;

            switch (authenticationMode)
            {
                case AuthenticationMode.Token:

                    _BaseUrl = inWebURL;

                    _NeedsToken = true;
                    _TokenUsername = username;
                    _TokenPassword = password;

                    //They specified their own token service URL, use that
                    if (!String.IsNullOrEmpty(inTokenUrl))
                    {
                        _TokenUrl = inTokenUrl;
                    }
                    else //apply convention to work ot what token url will be
                    {
                        _TokenUrl = HubInformation.ConstructTokenUrlFromServiceUrl(inWebURL);
                    }


                    break;
                case AuthenticationMode.Windows:
                    {
                        System.Net.NetworkCredential newCredential;

                        string[] credPieces = username.Split(('\\'));

                        if (credPieces.Length == 1)
                        { newCredential = new System.Net.NetworkCredential(credPieces[0], password); }
                        else
                        { newCredential = new System.Net.NetworkCredential(credPieces[1], password, credPieces[0]); }

                        _WebLocator.Credentials = newCredential;
                        break;
                    }
                case AuthenticationMode.CurrentWindows:
                    _WebLocator.Credentials = System.Net.CredentialCache.DefaultCredentials;
                    break;
                default:
                    //they don't want any authentication - do nothing
                    break;
            }
        }


        /// <summary>
        /// Hub connection with reprojection but no authentication.
        /// </summary>
        internal Locator(string inWebURL, string inLocatorId, bool inUseWireCompression, ICoordinateConversion inLocalCoordinateConversion)
        {
            _WebLocator = new ZALLETIA.LocatorHub.Client.Hub.LocatorHub();
            _WebLocator.Url = inWebURL;
            _LocatorID = inLocatorId;
            _UseWireCompression = inUseWireCompression;
            _Coordinate = inLocalCoordinateConversion;
        }

        /// <summary>
        /// The Finalizer. It will be specifically invoked the the <see cref="IDisposable"/> pattern when required if the class has not been properly disposed.
        /// </summary>
        ~Locator()
        {
            // Passes false so finalization never touches other managed objects, which may already
            // have been finalized.
            Dispose(false);
        }


        #region ILocator Members

        /// <summary>
        /// Performs a locator match using the supplied values. 
        /// </summary>
        /// <param name="inMatchTerm">The term to be matched (usually from free text entry box)</param>
        /// <param name="inQuery">Clause containing additional search criteria. Leave this parameter as an empty string to ignore.</param>
        /// <param name="inUseFuzzySearch">Whether to use fuzzy search algorithms and return multiple candidates</param>
        /// <param name="inPickedItem">String identifier for a picked item from a fuzzy search result. Only used in result unification - leave as empty string unless you know otherwise.</param>
        /// <param name="inReturnCoordinateSystem">EPSG reference of the projection system required in the result</param>
        /// <param name="inCacheID">Unique cache ID of a results cache to use if using result caching. Leave this parameter as an empty string to ignore.</param>
        /// <returns>A MatchResult representing the locator result</returns>
        /// <example>Find a place on our map
        ///<code lang="CS" source="..\Examples\Example.cs" region="Match" title="Usage of match" />
        ///</example>
        public MatchResult Match(string inMatchTerm, string inQuery, bool inUseFuzzySearch, string inPickedItem, int inReturnCoordinateSystem, string inCacheID)
        {
            // The plug-in result is returned as is; reprojection applies only to hub results.
            if (_Locator != null)
            {
                return _Locator.Match(inMatchTerm, inQuery, inUseFuzzySearch, inPickedItem, inReturnCoordinateSystem, inCacheID);
            }
            else
            {

                //Use a token if that is enabled
                if (_NeedsToken)
                {
                    // A new token is fetched on every call. GetToken runs before the URL is
                    // changed, so if it throws, the previous URL stays in place.
                    string inToken = HubInformation.GetToken(_TokenUrl, _TokenUsername, _TokenPassword);
                    // Built from _BaseUrl and not from the current Url, so repeated calls don't
                    // append "?Token=" more than once.
                    _WebLocator.Url = string.Format("{0}?Token={1}", _BaseUrl, inToken);
                }

                if (_UseWireCompression)
                {
                    byte[] inMatchResult_Binary = _WebLocator.Match_Binary(_LocatorID, inMatchTerm, inQuery, inUseFuzzySearch, inPickedItem, inReturnCoordinateSystem, inCacheID);
                    // The binary call returns compressed XML; it has to be inflated before the
                    // XmlSerializer can read it.
                    inMatchResult_Binary = Compressor.Decompress(inMatchResult_Binary);
                    XmlSerializer ser = new XmlSerializer(typeof(MatchResult));
                    MatchResult inMatchResult;
                    using (MemoryStream ms = new MemoryStream(inMatchResult_Binary))
                    {
                        inMatchResult = (MatchResult)ser.Deserialize(ms);
                    }

                    // Reprojects only when there is a record and the hub answered in a system
                    // other than the one requested.
                    if (inMatchResult.MatchedRecord != null && inMatchResult.ReturnedCoordinateSystem != inReturnCoordinateSystem)
                    {
                        inMatchResult = this.CloneAndProjectMatchedRecord(inMatchResult, inReturnCoordinateSystem);
                    }

                    return inMatchResult;
                }
                else
                {
                    MatchResult inMatchResult = _WebLocator.Match(_LocatorID, inMatchTerm, inQuery, inUseFuzzySearch, inPickedItem, inReturnCoordinateSystem, inCacheID);

                    if (inMatchResult.MatchedRecord != null && inMatchResult.ReturnedCoordinateSystem != inReturnCoordinateSystem)
                    {
                        inMatchResult = this.CloneAndProjectMatchedRecord(inMatchResult, inReturnCoordinateSystem);
                    }

                    return inMatchResult;
                }
            }

        }

        /// <summary>
        /// Performs a locator geocode using the supplied values.
        /// </summary>
        /// <param name="inMatchTerm">The term to be geocoded (usually from free text entry box)</param>
        /// <param name="inQuery">Clause containing additional geocode criteria. Leave this parameter as an empty string to ignore.</param>
        /// <param name="inUseFuzzySearch">Whether to use fuzzy search algorithms and return multiple candidates</param>
        /// <param name="inReturnCoordinateSystem">Projection reference of the projection system required in the result</param>
        /// <returns>A GeocodeResult representing the locator result</returns>
        /// <example>Return a point from a named position
        ///<code lang="CS" source="..\Examples\Example.cs" region="Geocode" title="Usage of geocode" />
        ///</example>
        public GeocodeResult Geocode(string inMatchTerm, string inQuery, bool inUseFuzzySearch, int inReturnCoordinateSystem)
        {
            if (_Locator != null)
            {
                return _Locator.Geocode(inMatchTerm, inQuery, inUseFuzzySearch, inReturnCoordinateSystem);
            }
            else
            {


                //Use a token if that is enabled
                if (_NeedsToken)
                {
                    // A fresh token per call, written onto the base URL so an earlier token is
                    // replaced and not appended.
                    string inToken = HubInformation.GetToken(_TokenUrl, _TokenUsername, _TokenPassword);
                    _WebLocator.Url = string.Format("{0}?Token={1}", _BaseUrl, inToken);
                }

                if (_UseWireCompression)
                {
                    byte[] inGeocodeResult_Binary = _WebLocator.Geocode_Binary(_LocatorID, inMatchTerm, inQuery, inUseFuzzySearch, inReturnCoordinateSystem);
                    inGeocodeResult_Binary = Compressor.Decompress(inGeocodeResult_Binary);
                    XmlSerializer ser = new XmlSerializer(typeof(GeocodeResult));
                    GeocodeResult inGeocodeResult;
                    using (MemoryStream ms = new MemoryStream(inGeocodeResult_Binary))
                    {
                        inGeocodeResult = (GeocodeResult)ser.Deserialize(ms);
                    }

                    // Geocode checks GeocodedLocation instead of a record; a null location means
                    // there is nothing to reproject.
                    if (inGeocodeResult.GeocodedLocation != null && inGeocodeResult.ReturnedCoordinateSystem != inReturnCoordinateSystem)
                    {
                        // Unlike the other helpers, this one changes the deserialized result
                        // itself rather than a copy.
                        inGeocodeResult = this.CloneAndProjectGeoCodeRecord(inGeocodeResult, inReturnCoordinateSystem);
                    }

                    return inGeocodeResult;
                }
                else
                {
                    GeocodeResult inGeocodeResult = _WebLocator.Geocode(_LocatorID, inMatchTerm, inQuery, inUseFuzzySearch, inReturnCoordinateSystem);
                    if (inGeocodeResult.GeocodedLocation != null && inGeocodeResult.ReturnedCoordinateSystem != inReturnCoordinateSystem)
                    {
                        inGeocodeResult = this.CloneAndProjectGeoCodeRecord(inGeocodeResult, inReturnCoordinateSystem);
                    }

                    return inGeocodeResult;
                }
            }

        }


        /// <summary>
        /// Performs a locator rectify using the supplied values.
        /// </summary>
        /// <param name="inMatchTerm">The term to be rectified (usually from free text entry box)</param>
        /// <param name="inQuery">Clause containing additional rectify criteria. Leave this parameter as an empty string to ignore.</param>
        /// <param name="inUseFuzzySearch">Whether to use fuzzy search algorithms and return multiple candidates</param>
        /// <param name="inReturnCoordinateSystem">Projection reference of the projection system required in the result</param>
        /// <returns>A RectifyResult representing the locator result</returns>
        /// <example>Find a place for use in our map rectification process
        ///<code lang="CS" source="..\Examples\Example.cs" region="Rectify" title="Usage of rectify" />
        ///</example>
        public RectifyResult Rectify(string inMatchTerm, string inQuery, bool inUseFuzzySearch, int inReturnCoordinateSystem)
        {
            if (_Locator != null)
            {
                return _Locator.Rectify(inMatchTerm, inQuery, inUseFuzzySearch, inReturnCoordinateSystem);
            }
            else
            {

                //Use a token if that is enabled
                if (_NeedsToken)
                {
                    string inToken = HubInformation.GetToken(_TokenUrl, _TokenUsername, _TokenPassword);
                    _WebLocator.Url = string.Format("{0}?Token={1}", _BaseUrl, inToken);
                }

                if (_UseWireCompression)
                {
                    byte[] inRectifyResult_Binary = _WebLocator.Rectify_Binary(_LocatorID, inMatchTerm, inQuery, inUseFuzzySearch, inReturnCoordinateSystem);

                    inRectifyResult_Binary = Compressor.Decompress(inRectifyResult_Binary);

                    XmlSerializer ser = new XmlSerializer(typeof(RectifyResult));
                    RectifyResult inRectifyResult;
                    using (MemoryStream ms = new MemoryStream(inRectifyResult_Binary))
                    {
                        inRectifyResult = (RectifyResult)ser.Deserialize(ms);
                    }

                    // Same rule as Match: reproject only a present record that came back in
                    // another coordinate system.
                    if (inRectifyResult.MatchedRecord != null && inRectifyResult.ReturnedCoordinateSystem != inReturnCoordinateSystem)
                    {
                        inRectifyResult = this.CloneAndProjectRectifyRecord(inRectifyResult, inReturnCoordinateSystem);
                    }
                    return inRectifyResult;
                }
                else
                {
                    RectifyResult inRectifyResult = _WebLocator.Rectify(_LocatorID, inMatchTerm, inQuery, inUseFuzzySearch, inReturnCoordinateSystem);

                    if (inRectifyResult.MatchedRecord != null && inRectifyResult.ReturnedCoordinateSystem != inReturnCoordinateSystem)
                    {
                        inRectifyResult = this.CloneAndProjectRectifyRecord(inRectifyResult, inReturnCoordinateSystem);
                    }
                    return inRectifyResult;
                }
            }
        }

        /// <summary>
        /// Performs a locator reverse geocode using the supplied values.
        /// </summary>
        /// <param name="matchTerm">The term to be reverse geocoded (optional in some locators)</param>
        /// <param name="point">Point at which to perform the reverse geocode.</param>
        /// <param name="inputCoordinateSystem">Projection reference of the projection system in which the input point is</param>
        /// <param name="maximumSearchRadius">The maximum radius to look in for candidate results</param>
        /// <param name="distanceUnits">The units to express the maximum search radius in</param>
        /// <param name="maximumCount">The maximum number of candidates to return</param>
        /// <param name="returnCoordinateSystem">Projection reference of the projection system required in the result</param>
        /// <returns>A ReverseGeocodeResult representing the locator result</returns>
        /// <example>Find the closest road to a point on our map
        ///<code lang="CS" source="..\Examples\Example.cs" region="ReverseGeocode" title="Usage of reverse geocode" />
        ///</example>
        public ReverseGeocodeResult ReverseGeocode(string matchTerm, Point point, int inputCoordinateSystem, double maximumSearchRadius, DistanceUnits distanceUnits, int maximumCount, int returnCoordinateSystem)
        {
            if (this._Locator != null)
            {
                return this._Locator.ReverseGeocode(matchTerm, point, inputCoordinateSystem, maximumSearchRadius, distanceUnits, maximumCount, returnCoordinateSystem);
            }
            else
            {

                //Use a token if that is enabled
                if (this._NeedsToken)
                {
                    // Token refreshed per call, the same as the other hub operations.
                    string tok = HubInformation.GetToken(this._TokenUrl, this._TokenUsername, this._TokenPassword);
                    this._WebLocator.Url = string.Format("{0}?Token={1}", this._BaseUrl, tok);
                }

                if (this._UseWireCompression)
                {
                    byte[] rgeo_binary = this._WebLocator.ReverseGeocode_Binary(this._LocatorID, matchTerm, point, inputCoordinateSystem, maximumSearchRadius, distanceUnits, maximumCount, returnCoordinateSystem);

                    rgeo_binary = Compressor.Decompress(rgeo_binary);

                    XmlSerializer ser = new XmlSerializer(typeof(ReverseGeocodeResult));
                    ReverseGeocodeResult rgeo;
                    using (MemoryStream ms = new MemoryStream(rgeo_binary))
                    {
                        rgeo = (ReverseGeocodeResult)ser.Deserialize(ms);
                    }

                    // Reverse geocode results are tables, so the check is on TableData, not on a
                    // single record.
                    if (rgeo.TableData != null && rgeo.ReturnedCoordinateSystem != returnCoordinateSystem)
                    {
                        rgeo = this.CloneAndProjectReverseGeocodeResult(rgeo, returnCoordinateSystem);
                    }

                    return rgeo;
                }
                else
                {
                    ReverseGeocodeResult rgeo = this._WebLocator.ReverseGeocode(this._LocatorID, matchTerm, point, inputCoordinateSystem, maximumSearchRadius, distanceUnits, maximumCount, returnCoordinateSystem);

                    if (rgeo.TableData != null && rgeo.ReturnedCoordinateSystem != returnCoordinateSystem)
                    {
                        rgeo = this.CloneAndProjectReverseGeocodeResult(rgeo, returnCoordinateSystem);
                    }

                    return rgeo;
                }
            }

        }

        /// <summary>
        /// Builds a copy with every Point and Envelope column converted. If there is no converter,
        /// or any conversion throws, the original unprojected result is returned, still marked with
        /// its own coordinate system.
        /// </summary>
        private ReverseGeocodeResult CloneAndProjectReverseGeocodeResult(ReverseGeocodeResult resultToClone, int returnCoordinateSystem)
        {
            if (this._Coordinate == null)
            {
                return resultToClone;
            }

            try
            {
                ReverseGeocodeResult newResults = new ReverseGeocodeResult();
                newResults.TypeOfResult = resultToClone.TypeOfResult;
                newResults.CoordinateSystemStatus = CoordinateProjectionStatus.Transformed;
                newResults.ReturnedCoordinateSystem = returnCoordinateSystem;

                // Copying the column definitions first keeps positions aligned, so pos indexes the
                // same column in the old row and the new one.
                newResults.TableData = new LocatorResultTable(resultToClone.TableData.Columns.ToArray());

                foreach (LocatorResultRow row in resultToClone.TableData.Rows)
                {
                    LocatorResultRow newRow = newResults.TableData.Rows.InsertNewRow();

                    int pos = 0;
                    foreach (LocatorColumn col in resultToClone.TableData.Columns)
                    {
                        if (col.ColumnType == LocatorColumnType.Point)
                        {
                            // The source system is the one the hub reported, not the input point's
                            // coordinate system.
                            newRow.SetValue(pos ,this._Coordinate.ConvertToCoordinateSystem((Point)row.GetValue(pos), resultToClone.ReturnedCoordinateSystem, returnCoordinateSystem));
                        }
                        else if (col.ColumnType == LocatorColumnType.Envelope)
                        {
                            newRow.SetValue(pos, this._Coordinate.ConvertToCoordinateSystem((Envelope)row.GetValue(pos), resultToClone.ReturnedCoordinateSystem, returnCoordinateSystem));
                        }
                        else
                        {
                            //just copy - they are not CS dependant
                            newRow.SetValue(pos, row.GetValue(pos));
                        }

                        pos++;
                    }
                }

                // Once projection succeeds, the status becomes Transformed and the returned system
                // becomes the requested one.
                return newResults;
            }
            catch (Exception)
            {
                // Any conversion failure discards the partial copy, so the caller never gets a
                // half-projected table.
                return resultToClone;
            }
        }

        /// <summary>
        /// Returns the results of a named query on the locator
        /// </summary>
        /// <param name="inMatchTerm">A term necessary to match a record</param>
        /// <param name="inRecordId">The identifier for the record to return</param>
        /// <param name="inRecordIdType">The type of the identifier supplied</param>
        /// <param name="inReturnCoordinateSystem">Projection reference of the projection system required in the result</param>
        /// <returns>A FetchRecordResult representing the locator result</returns>
        /// <example>Find the matching feature tables for a feature type
        ///<code lang="CS" source="..\Examples\Example.cs" region="FetchRecord" title="Usage of fetch record" />
        ///</example>
        public FetchRecordResult FetchRecord(string inMatchTerm, string inRecordId, RecordIdentifierType inRecordIdType, int inReturnCoordinateSystem)
        {
            if (this._Locator != null)
            {
                return this._Locator.FetchRecord(inMatchTerm, inRecordId, inRecordIdType, inReturnCoordinateSystem);
            }
            else
            {


                //Use a token if that is enabled
                if (this._NeedsToken)
                {
                    // Token refreshed per call, the same as the other hub operations.
                    string inToken = HubInformation.GetToken(this._TokenUrl, this._TokenUsername, this._TokenPassword);
                    this._WebLocator.Url = string.Format("{0}?Token={1}", this._BaseUrl, inToken);
                }

                if (this._UseWireCompression)
                {
                    byte[] inFetchRecord_Binary = this._WebLocator.FetchRecord_Binary(this._LocatorID, inMatchTerm, inRecordId, inRecordIdType, inReturnCoordinateSystem);

                    inFetchRecord_Binary = Compressor.Decompress(inFetchRecord_Binary);

                    XmlSerializer ser = new XmlSerializer(typeof(FetchRecordResult));
                    FetchRecordResult inFetchRecord;
                    using (MemoryStream ms = new MemoryStream(inFetchRecord_Binary))
                    {
                        inFetchRecord = (FetchRecordResult)ser.Deserialize(ms);
                    }

                    // Fetched records are tables; a null TableData is returned untouched.
                    if (inFetchRecord.TableData != null && inFetchRecord.ReturnedCoordinateSystem != inReturnCoordinateSystem)
                    {
                        inFetchRecord = this.CloneAndProjectFetchedRecord(inFetchRecord, inReturnCoordinateSystem);
                    }
                    return inFetchRecord;
                }
                else
                {
                    FetchRecordResult inFetchRecord = this._WebLocator.FetchRecord(this._LocatorID, inMatchTerm, inRecordId, inRecordIdType, inReturnCoordinateSystem);

                    if (inFetchRecord.TableData != null && inFetchRecord.ReturnedCoordinateSystem != inReturnCoordinateSystem)
                    {
                        inFetchRecord = this.CloneAndProjectFetchedRecord(inFetchRecord, inReturnCoordinateSystem);
                    }
                    return inFetchRecord;
                }
            }
        }

        /// <summary>
        /// A function to discover details about the locator's functional capabilities
        /// </summary>
        /// <returns>A LocatorCapabilities object representing the locator's capabilities</returns>
        /// <example>Find what feature tables a locator can work with
        ///<code lang="CS" source="..\Examples\Example.cs" region="Capabilities" title="Usage of locator capabilities" />
        ///</example>
        public LocatorCapabilities Capabilities()
        {
            if (_Locator != null)
            {
              return  _Locator.Capabilities();
            }
            else
            {

                //Use a token if that is enabled
                if (_NeedsToken)
                {
                    // Capabilities has no binary path; _UseWireCompression is ignored here.
                    string inToken = HubInformation.GetToken(_TokenUrl, _TokenUsername, _TokenPassword);
                    _WebLocator.Url = string.Format("{0}?Token={1}", _BaseUrl, inToken);
                }

                // No reprojection. CoordinateSystem reports the locator's own system whatever the
                // caller uses.
                return _WebLocator.Capabilities(_LocatorID);
            }
        }

        /// <summary>
        /// Only plug-ins that implement ILocatorDiagnostics have a log; hub locators and other
        /// plug-ins give an empty string.
        /// </summary>
        internal string LastRunDiagnosticLog()
        {
            if (_Locator != null)
            {
                if (_Locator is ILocatorDiagnostics)
                {
                    return ((ILocatorDiagnostics)_Locator).LastOperationDiagnostics();
                }
                else
                {
                    return "";
                }

            }
            return "";
        }

        /// <summary>
        /// Copy-and-project for the single matched record. On any failure the original is returned
        /// unchanged, so the caller can compare ReturnedCoordinateSystem with the requested system.
        /// </summary>
        private MatchResult CloneAndProjectMatchedRecord(MatchResult r, int inReturnCoordinateSystem)
        {
            if (this._Coordinate == null)
            {
                return r;
            }

            try
            {
                MatchResult newResults = new MatchResult();
                newResults.TypeOfResult = r.TypeOfResult;
                newResults.CustomMessage = r.CustomMessage;
                newResults.CoordinateSystemStatus = CoordinateProjectionStatus.Transformed;
                newResults.ReturnedCoordinateSystem = inReturnCoordinateSystem;

                // Copying the columns keeps value positions the same as in the source record.
                newResults.MatchedRecord = new LocatorMatchedRecord(r.MatchedRecord.Columns.ToArray());

                int pos = 0;
                foreach (LocatorColumn col in r.MatchedRecord.Columns)
                {
                    if (col.ColumnType == LocatorColumnType.Point)
                    {
                        newResults.MatchedRecord.SetValue(pos ,this._Coordinate.ConvertToCoordinateSystem((Point)r.MatchedRecord.GetValue(pos), r.ReturnedCoordinateSystem, inReturnCoordinateSystem));
                    }
                    else if (col.ColumnType == LocatorColumnType.Envelope)
                    {
                        newResults.MatchedRecord.SetValue(pos, this._Coordinate.ConvertToCoordinateSystem((Envelope)r.MatchedRecord.GetValue(pos), r.ReturnedCoordinateSystem, inReturnCoordinateSystem));
                    }
                    else
                    {
                        //just copy - they are not CS dependant
                        newResults.MatchedRecord.SetValue(pos, r.MatchedRecord.GetValue(pos));
                    }

                    pos++;
                }

                return newResults;
            }
            catch (Exception)
            {
                // A failed conversion falls back to the untouched original rather than a partial
                // copy.
                return r;
            }

        }

        /// <summary>
        /// Same copy-and-project rules as CloneAndProjectMatchedRecord, applied to a rectify
        /// result.
        /// </summary>
        private RectifyResult CloneAndProjectRectifyRecord(RectifyResult r, int inReturnCoordinateSystem)
        {
            if (this._Coordinate == null)
            {
                return r;
            }

            try
            {
                RectifyResult newResults = new RectifyResult();
                newResults.TypeOfResult = r.TypeOfResult;
                newResults.CustomMessage = r.CustomMessage;
                newResults.CoordinateSystemStatus = CoordinateProjectionStatus.Transformed;
                newResults.ReturnedCoordinateSystem = inReturnCoordinateSystem;

                newResults.MatchedRecord = new LocatorMatchedRecord(r.MatchedRecord.Columns.ToArray());

                int pos = 0;
                foreach (LocatorColumn col in r.MatchedRecord.Columns)
                {
                    if (col.ColumnType == LocatorColumnType.Point)
                    {
                        newResults.MatchedRecord.SetValue(pos ,this._Coordinate.ConvertToCoordinateSystem((Point)r.MatchedRecord.GetValue(pos), r.ReturnedCoordinateSystem, inReturnCoordinateSystem));
                    }
                    else if (col.ColumnType == LocatorColumnType.Envelope)
                    {
                        newResults.MatchedRecord.SetValue(pos, this._Coordinate.ConvertToCoordinateSystem((Envelope)r.MatchedRecord.GetValue(pos), r.ReturnedCoordinateSystem, inReturnCoordinateSystem));
                    }
                    else
                    {
                        //just copy - they are not CS dependant
                        newResults.MatchedRecord.SetValue(pos, r.MatchedRecord.GetValue(pos));
                    }

                    pos++;
                }

                return newResults;
            }
            catch (Exception)
            {
                return r;
            }
        }

        /// <summary>
        /// Updates r in place. The coordinate system, status and location are assigned only after
        /// the conversion succeeds, so a throw leaves r consistent and unprojected.
        /// </summary>
        private GeocodeResult CloneAndProjectGeoCodeRecord(GeocodeResult r, int inReturnCoordinateSystem)
        {
            if (this._Coordinate == null)
            {
                return r;
            }

            try
            {
                // Converting first, before any field is assigned, avoids a result that is marked
                // Transformed but holds the old point.
                Point p = this._Coordinate.ConvertToCoordinateSystem(r.GeocodedLocation, r.ReturnedCoordinateSystem, inReturnCoordinateSystem);
                r.ReturnedCoordinateSystem = inReturnCoordinateSystem;
                r.CoordinateSystemStatus = CoordinateProjectionStatus.Transformed;
                r.GeocodedLocation = p;

            }
            catch (Exception)
            {
                return r;
            }

            return r;
        }

        /// <summary>
        /// Same row-by-row copy as the reverse geocode helper. Any failure returns the original
        /// table unprojected.
        /// </summary>
        private FetchRecordResult CloneAndProjectFetchedRecord(FetchRecordResult r, int inReturnCoordinateSystem)
        {
            if (this._Coordinate == null)
            {
                return r;
            }

            try
            {
                FetchRecordResult newResults = new FetchRecordResult();
                newResults.TypeOfResult = r.TypeOfResult;
                newResults.CoordinateSystemStatus = CoordinateProjectionStatus.Transformed;
                newResults.ReturnedCoordinateSystem = inReturnCoordinateSystem;

                newResults.TableData = new LocatorResultTable(r.TableData.Columns.ToArray());


                foreach (LocatorResultRow row in r.TableData.Rows)
                {
                    LocatorResultRow newRow = newResults.TableData.Rows.InsertNewRow();

                    int pos = 0;
                    foreach (LocatorColumn col in r.TableData.Columns)
                    {
                        if (col.ColumnType == LocatorColumnType.Point )
                        {
                            newRow.SetValue(pos, this._Coordinate.ConvertToCoordinateSystem((Point)row.GetValue(pos), r.ReturnedCoordinateSystem, inReturnCoordinateSystem));
                        }
                        else if (col.ColumnType == LocatorColumnType.Envelope)
                        {
                            newRow.SetValue(pos, this._Coordinate.ConvertToCoordinateSystem((Envelope)row.GetValue(pos), r.ReturnedCoordinateSystem, inReturnCoordinateSystem));
                        }
                        else
                        {
                            // Columns that are not geometry are copied as they are because they
                            // don't depend on a coordinate system.
                            newRow.SetValue(pos, row.GetValue(pos));
                        }
                        pos++;
                    }

                }
                return newResults;

            }
            catch (Exception)
            {
                return r;
            }
        }

        #endregion


        #region IDisposable Members

        /// <summary>
        /// Calls methods to release unmanaged resources and properly clean-up the object instance.
        /// </summary>
        /// <remarks>
        /// This function does not get called by the garbage collector, therefore optimizes application performance.
        /// </remarks>
        public void Dispose()
        {
            // Releases the plug-in and any owned providers now, then stops the finalizer from
            // running a second time.
            Dispose(true);

            //Remove the finializer call from the finalization queue since dispose has already been called - no need to call again (that is a no-no!!)
            GC.SuppressFinalize(this);
        }

        //Handles disposition for the class instance
        private bool disposed;

        /// <summary>
        /// disposing is true only when called from Dispose(); from the finalizer, no other objects
        /// are touched. The disposed flag makes repeated calls do nothing.
        /// </summary>
        private void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                if (disposing)
                {
                    if (_Locator != null)
                    {
                        try
                        {
                            // A plug-in that throws on Dispose must not stop the providers below
                            // from being released; finally always clears the reference.
                            if (_Locator != null)
                            { _Locator.Dispose(); }
                        }
                        catch (Exception)
                        {
                            //do nothing - just try to clean-up here.
                        }
                        finally
                        {
                            _Locator = null;
                        }
                    }

                    // Shared providers are disposed only when this locator owns them, as shown by
                    // the _Dispose flags set elsewhere.
                    if (_CacheProvider != null && _DisposeCacheProvider == true)
                    {
                        try
                        {
                            _CacheProvider.Dispose();
                            _CacheProvider = null;
                        }
                        catch (Exception)
                        {
                            //do nothing - just try to clean-up
                        }
                        finally
                        {
                            _CacheProvider = null;
                        }
                    }


                    // Same ownership rule as the cache provider: a shared converter stays alive
                    // for its other users.
                    if (_Coordinate != null && _DisposeCoordinateProvider == true)
                    {
                        try
                        {
                            _Coordinate.Dispose();
                            _Coordinate = null;
                        }
                        catch (Exception)
                        {
                            //do nothing - just try to clean-up
                        }
                        finally
                        {
                            _Coordinate = null;
                        }
                    }
                }
                // Set even when disposing is false, so a later call cannot release anything a
                // second time.
                disposed = true;
            }
        }

        #endregion
    }
}
