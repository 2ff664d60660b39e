/*
 * Provides the shared base for locator plug-ins. A subclass implements Init, sets
 * CoordinateSystem, fills SupportedTargetElements and overrides InstantiateTarget. Every
 * target-based operation then runs the same way: it resets the shared cancel context, may start a
 * diagnostic trace, and asks InstantiateTarget for target logic matching the match term. It
 * initialises that target with the configuration, cache, trace and cancel context, calls the
 * matching target method, and swaps in a cancel result if a cancel was raised. It then stamps,
 * projects or unit-converts the result for the caller. The target is disposed and the trace
 * terminated in finally blocks. The trace field and the single cancel context are instance state
 * shared by every operation on one instance.
 */
using System.Collections.Generic;
using System.Text;
using System;
using System.Data;
using ZALLETIA.LocatorHub.Client;
using System.Xml.Serialization;
using System.Xml;
using ZALLETIA.LocatorHub.Kernal.Diagnostics;
using ZALLETIA.LocatorHub.Client.Configuration;

namespace ZALLETIA.LocatorHub.Kernal
{
    /// <summary>
    /// A subclass must implement Init and normally overrides InstantiateTarget, because the base
    /// version returns null and every target-based operation then reports an unrecognised target or
    /// a general error. CoordinateSystem is never assigned here, so it stays 0 unless a subclass
    /// sets or overrides it. Capabilities needs no target and only lists what the subclass
    /// registered.
    /// </summary>
    public abstract class LocatorBase : ILocator, IDisposable, ILocatorDiagnostics, ISupportOperationCancel
    {
        #region Private Fields

        /// <summary>
        /// Set by one of the three constructors. It stays null when the XmlReader or
        /// PlugInSpecificConfig constructor finds no plug-in attribute. It is handed unchanged to
        /// every target's Init and is disposed and cleared by Dispose(true).
        /// </summary>
        private PlugInProperties _LocatorConfig = null;
        /// <summary>
        /// Supplied by the constructor and never replaced. Every target receives this same provider
        /// through Init, so targets created by different calls share it.
        /// </summary>
        private ICacheProvider _CacheProvider = null;
        /// <summary>
        /// Defaults to meters. ReverseGeocode converts the caller's search radius into these units
        /// before calling the target, and converts the returned distance column back out of them.
        /// </summary>
        private DistanceUnits _Units = DistanceUnits.Meters;
        /// <summary>
        /// Created in each constructor before Init runs, so a subclass can add entries during Init.
        /// Capabilities copies its contents into each result.
        /// </summary>
        private List<TargetElementDefinition> _SupportedTargetElements = null;
        /// <summary>
        /// May be null. When it is null, the projection helpers mark results with
        /// NoProjectionEngineSupport, and ReverseGeocode returns
        /// InputPointCoordinateConversionFailed when the input point would need converting.
        /// </summary>
        private ICoordinateConversion _CoordinateConversion = null;
        /// <summary>
        /// ReverseGeocode treats -1 here as an unknown system and then skips input point
        /// conversion. Every operation uses this value as the source system when projecting.
        /// </summary>
        private int _CoordinateSystem;
        /// <summary>
        /// Replaced or cleared at the start of operations, so it holds only the trace of the latest
        /// operation. It is null whenever diagnostics were off for that operation, and
        /// LastOperationDiagnostics reads it after the call has finished.
        /// </summary>
        private DiagnosticTrace _LastTrace;

        /// <summary>
        /// One context lives as long as the instance. Operations reset it at their start,
        /// CancelCurrentOperation sets it, and each target receives this same object so that it can
        /// observe the flag.
        /// </summary>
        private OperationCancelContext _Context = new OperationCancelContext();

        private static System.Diagnostics.TraceSource Log = new System.Diagnostics.TraceSource("ZALLETIA.Locator.Trace");

        #endregion Private Fields

        #region Constructor

        /// <summary>
        /// Builds the configuration by deserialising XML into the property type named by the
        /// concrete class's plug-in attribute, then runs Init.
        /// </summary>
        public LocatorBase(XmlReader inLocatorConfiguration, ICoordinateConversion inCoordinateConversionMechanism, ICacheProvider inCacheProvider)
        {
            // Created before anything else, so Init and subclass code can add to it without a null
            // check.
            _SupportedTargetElements = new List<TargetElementDefinition>();
            _CoordinateConversion = inCoordinateConversionMechanism;
            _CacheProvider = inCacheProvider;

            Type propertyType = null;
            // GetType returns the runtime subclass, so the attribute is looked up on the concrete
            // locator. Because inherit is true, an attribute placed on an ancestor class is also
            // found.
            Type me = this.GetType();
            // When several plug-in attributes are found, the last one in the list decides the
            // property type.
            foreach (Attribute thisAttr in me.GetCustomAttributes(typeof(LocatorPlugInAttribute), true))
            {
                propertyType = ((LocatorPlugInAttribute)thisAttr).PlugInPropertyInstanceType;
            }

            // Without a plug-in attribute, no configuration is read and the configuration stays
            // null.
            if (propertyType != null)
            {
                // A serializer is built for the attribute's property type on every construction.
                // If that type cannot be handled by XmlSerializer, the constructor throws before
                // Init runs.
                XmlSerializer ser = new XmlSerializer(propertyType);
                // The reader has to hold XML for the type named by the plug-in attribute; any
                // other root makes the serializer throw.
                _LocatorConfig = (PlugInProperties)ser.Deserialize(inLocatorConfiguration);
            }

            // Init runs last in every constructor, so subclasses can rely on the configuration,
            // conversion and cache fields being set.
            Init();
        }

        /// <summary>
        /// Takes an already built properties object and stores it before validating it. If the
        /// subclass has a plug-in attribute, the object must be an instance of the attribute's
        /// property type, or the constructor throws and Init is never called.
        /// </summary>
        public LocatorBase(PlugInProperties inProperties, ICoordinateConversion inCoordinateConversionMechanism, ICacheProvider inCacheProvider)
        {
            _LocatorConfig = inProperties;
            _CoordinateConversion = inCoordinateConversionMechanism;
            _CacheProvider = inCacheProvider;
            _SupportedTargetElements = new List<TargetElementDefinition>();

            Type me = this.GetType();
            Type propertyType = null;
            foreach (Attribute thisAttr in me.GetCustomAttributes(typeof(LocatorPlugInAttribute), true))
            {
                propertyType = ((LocatorPlugInAttribute)thisAttr).PlugInPropertyInstanceType;
            }

            // Passing null properties together with a plug-in attribute also throws, because
            // Type.IsInstanceOfType returns false for null.
            if (propertyType != null)
            {
                // Without a plug-in attribute, any properties object is accepted without a type
                // check.
                if (!propertyType.IsInstanceOfType(inProperties))
                {
                    // A plain Exception is raised, so callers cannot tell this failure apart from
                    // other errors by its type.
                    throw new Exception("Invalid Property Definition");
                }
            }

            Init();
        }

        /// <summary>
        /// Builds the configuration by handing the plug-in specific configuration to the property
        /// type's constructor through reflection. Errors that constructor raises surface as a
        /// TargetInvocationException from Activator.
        /// </summary>
        public LocatorBase(PlugInSpecificConfig inConfig, ICoordinateConversion inCoordinateConversionMechanism, ICacheProvider inCacheProvider)
        {
            _CoordinateConversion = inCoordinateConversionMechanism;
            _SupportedTargetElements = new List<TargetElementDefinition>();
            _CacheProvider = inCacheProvider;

            Type me = this.GetType();
            Type propertyType = null;
            foreach (Attribute thisAttr in me.GetCustomAttributes(typeof(LocatorPlugInAttribute), true))
            {
                propertyType = ((LocatorPlugInAttribute)thisAttr).PlugInPropertyInstanceType;
            }

            // Without a plug-in attribute, inConfig is ignored and the configuration stays null.
            if (propertyType != null)
            {
                // The property type needs a public constructor that takes the plug-in specific
                // configuration, or Activator throws.
                _LocatorConfig = (PlugInProperties)Activator.CreateInstance(propertyType, new object[] { inConfig });
            }

            Init();
        }

        #endregion Constructor

        #region Contructor Support Methods

        /// <summary>
        /// Called from every base constructor. In C# the base constructor runs before the subclass
        /// constructor body, so field initialisers in the subclass have run but its constructor
        /// body has not. Fields the subclass sets in its own constructor are therefore still unset
        /// when Init runs.
        /// </summary>
        protected abstract void Init();

        #endregion Contructor Support Methods

        #region Finalizer

        /// <summary>
        /// Runs only when Dispose was never called; it releases nothing managed, since the
        /// configuration may already be finalized.
        /// </summary>
        ~LocatorBase()
        {
            Dispose(false);
        }

        #endregion Finalizer

        #region ILocator Implementation

        /// <summary>
        /// Lists the coordinate system and the registered target elements. No target is created, so
        /// only the trace and the cancel context are involved.
        /// </summary>
        public virtual LocatorCapabilities Capabilities()
        {
            // Clearing first means LastOperationDiagnostics returns an empty string when
            // diagnostics are off for this call, rather than the trace of an earlier call.
            _LastTrace = null;
            LocatorCapabilities lc;
            try
            {
                // Clears any cancel left from an earlier operation, so only a cancel raised during
                // this call counts.
                _Context.Reset();
                // The flag is read on every call, so switching diagnostics on or off takes effect
                // from the next operation.
                if (DiagnosticEnvironment.CaptureDiagnosticData)
                {
                    _LastTrace = CreateNewDiagnosticTrace();
                }

                if (_LastTrace != null)
                {
                    // Capabilities has no inputs to record, so the trace is opened with a null
                    // argument.
                    _LastTrace.InitialiseTrace(TypeOfLocatorOperation.Capabilities, null);
                }

                lc = new LocatorCapabilities();
                // Read through the virtual property, so a subclass override of CoordinateSystem is
                // what callers see.
                lc.CoordinateSystem = this.CoordinateSystem;
                lc.TypeOfResult = CapabilitiesResultCodes.CapabilitiesListed;
                // The elements are copied into the result's own list, so callers changing that
                // list do not alter the registered list. The element objects themselves are
                // shared.
                foreach (TargetElementDefinition def in _SupportedTargetElements)
                {
                    lc.TargetElements.Add(def);
                }

                // A cancel during the call replaces the whole result, so a partial capability list
                // is never returned.
                if (_Context.HasBeenCancelled)
                {
                    if (_LastTrace != null)
                    {
                        _LastTrace.TraceMessage("Operation Cancelled.");
                    }
                    lc = new LocatorCapabilities();
                    lc.TypeOfResult = CapabilitiesResultCodes.OperationCancelled;
                }
            }
            catch (Exception ex)
            {
                // Trace errors are swallowed so that the caller gets the original exception.
                try
                {
                    if (_LastTrace != null)
                    {
                        _LastTrace.ExceptionOccured(ex);
                    }
                }
                catch (Exception) { }
                // Rethrowing with "throw ex" resets the stack trace to this method; the original
                // stack survives only in what the trace recorded.
                throw ex;
            }
            finally
            {
                try
                {
                    if (_LastTrace != null)
                    {
                        _LastTrace.TerminateTrace();
                    }
                }
                catch (Exception) { }
            }

            return lc;
        }

        /// <summary>
        /// Fetches a record by identifier from the target chosen by inMatchTerm and returns it in
        /// the requested coordinate system. For example, with CoordinateSystem 4326 and a request
        /// for -1 or 4326, no projection is done and the status is NotRequired. A request for any
        /// other system goes through CloneAndProjectFetchedRecord.
        /// </summary>
        public virtual FetchRecordResult FetchRecord(string inMatchTerm, string inRecordId, RecordIdentifierType inRecordIdType, int inReturnCoordinateSystem)
        {
            // Cleared before the try, so even an early unrecognised-target return leaves no stale
            // trace behind.
            _LastTrace = null;

            FetchRecordResult result = null;
            TargetLogic target = null;
            try
            {
                _Context.Reset();
                if (DiagnosticEnvironment.CaptureDiagnosticData)
                {
                    _LastTrace = CreateNewDiagnosticTrace();
                }

                if (_LastTrace != null)
                {
                    _LastTrace.InitialiseTrace(TypeOfLocatorOperation.FetchRecord, inMatchTerm, inRecordId, inRecordIdType, inReturnCoordinateSystem);
                }

                // -1 means "use this locator's own coordinate system", which also avoids any
                // projection later.
                if (inReturnCoordinateSystem == -1)
                {
                    inReturnCoordinateSystem = this.CoordinateSystem;
                }

                // Called once per operation, and the target it returns is owned by this call
                // alone. It is disposed in the finally block below.
                target = InstantiateTarget(inMatchTerm);

                // Subclasses return null for target IDs they don't recognise; the base
                // InstantiateTarget always returns null.
                if (target == null)
                {
                    result = new FetchRecordResult();
                    result.ReturnedCoordinateSystem = inReturnCoordinateSystem;
                    result.TypeOfResult = FetchRecordResultCodes.UnrecognisedTarget;

                    // Returning from inside the try still runs the finally block, so the trace is
                    // terminated. There is no target to dispose on this path.
                    return result;
                }

                // The target gets the current trace and the shared cancel context so it can log to
                // and check the same operation.
                target.Init(_LocatorConfig, _CacheProvider, _LastTrace, _Context);
                // The target runs with the cancel context it was given. A cancel can arrive while
                // it works and is only acted on in the check that follows.
                result = target.FetchRecord(inRecordId, inRecordIdType);

                if (_Context.HasBeenCancelled)
                {
                    if (_LastTrace != null)
                    {
                        _LastTrace.TraceMessage("Operation Cancelled.");
                    }
                    result = new FetchRecordResult();
                    result.TypeOfResult = FetchRecordResultCodes.OperationCancelled;
                    // The cancel result reports the requested system. No data has been projected
                    // into it.
                    result.ReturnedCoordinateSystem = inReturnCoordinateSystem;

                }

                // Projection runs whenever table data exists, even after a cancel replaced the
                // result, so a cancelled result with data still goes through projection.
                if (result.TableData != null)
                {
                    // The target's result is assumed to be in this locator's coordinate system;
                    // the clone reads this value as the source system, so it must be set before
                    // projecting.
                    result.ReturnedCoordinateSystem = this.CoordinateSystem;
                    // NotRequired is the default status. It changes only if projection succeeds
                    // (Transformed), fails (NotPossible) or has no conversion mechanism
                    // (NoProjectionEngineSupport).
                    result.CoordinateSystemStatus = (CoordinateProjectionStatus.NotRequired);
                    if (inReturnCoordinateSystem != this.CoordinateSystem)
                    {
                        // On success this returns a new result object, and the target's own result
                        // is no longer used.
                        result = CloneAndProjectFetchedRecord(result, inReturnCoordinateSystem);
                    }
                }
            }
            catch (Exception ex)
            {
                try
                {
                    if (_LastTrace != null)
                    {
                        _LastTrace.ExceptionOccured(ex);
                    }
                }
                catch (Exception) { }
                throw ex;
            }
            finally
            {
                try
                {
                    // Each call creates its own target, which is always disposed here, even after
                    // an exception or an early return.
                    if (target != null)
                    {
                        target.Dispose();
                    }
                    target = null;
                }
                catch (Exception) { }
                try
                {
                    if (_LastTrace != null)
                    {
                        _LastTrace.TerminateTrace();
                    }
                }
                catch (Exception) { }
            }

            return result;
        }

        /// <summary>
        /// Geocodes a free-text query against the target chosen by inMatchTerm and returns a single
        /// location. When the return system differs from this locator's, the location is projected
        /// in place.
        /// </summary>
        public virtual GeocodeResult Geocode(string inMatchTerm, string inQuery, bool inUseFuzzySearch, int inReturnCoordinateSystem)
        {
            GeocodeResult result = null;
            TargetLogic target = null;

            _LastTrace = null;

            try
            {
                _Context.Reset();
                if (DiagnosticEnvironment.CaptureDiagnosticData)
                {
                    _LastTrace = CreateNewDiagnosticTrace();
                }

                if (_LastTrace != null)
                {
                    _LastTrace.InitialiseTrace(TypeOfLocatorOperation.Geocode, inMatchTerm, inQuery, inUseFuzzySearch, inReturnCoordinateSystem);
                }

                if (inReturnCoordinateSystem == -1)
                {
                    inReturnCoordinateSystem = this.CoordinateSystem;
                }

                target = InstantiateTarget(inMatchTerm);

                if (target == null)
                {
                    result = new GeocodeResult();
                    result.ReturnedCoordinateSystem = inReturnCoordinateSystem;
                    result.TypeOfResult = GeoCodeResultCodes.UnrecognisedTarget;
                    return result;
                }

                target.Init(_LocatorConfig, _CacheProvider, _LastTrace, _Context);
                // The fuzzy search flag is passed to the target unchanged; this method does not
                // interpret it.
                result = target.Geocode(inQuery, inUseFuzzySearch);

                if (_Context.HasBeenCancelled)
                {
                    if (_LastTrace != null)
                    {
                        _LastTrace.TraceMessage("Operation Cancelled.");
                    }
                    result = new GeocodeResult();
                    result.TypeOfResult = GeoCodeResultCodes.OperationCancelled;
                    result.ReturnedCoordinateSystem = inReturnCoordinateSystem;
                }

                // Only a successful geocode is stamped, rounded and projected; any other code
                // keeps the coordinate system set by the target or the cancel branch.
                if (result.TypeOfResult == GeoCodeResultCodes.GeocodeSuccessful)
                {
                    result.ReturnedCoordinateSystem = this.CoordinateSystem;
                    result.CoordinateSystemStatus = (CoordinateProjectionStatus.NotRequired);
                    // The score is rounded to two places before projection, e.g. 87.456 becomes
                    // 87.46, so a projected result carries the rounded score.
                    result.GeocodedRecordScore = Math.Round(result.GeocodedRecordScore, 2);
                    if (inReturnCoordinateSystem != this.CoordinateSystem)
                    {
                        // Unlike the other projection helpers, this one updates the same result
                        // object. The returned reference is therefore the target's result,
                        // carrying its new location and status.
                        result = CloneAndProjectGeoCodeRecord(result, inReturnCoordinateSystem);
                    }
                }
            }
            catch (Exception ex)
            {
                try
                {
                    if (_LastTrace != null)
                    {
                        _LastTrace.ExceptionOccured(ex);
                    }
                }
                catch (Exception) { }
                throw ex;
            }
            finally
            {
                try
                {
                    if (target != null)
                    {
                        target.Dispose();
                    }
                    target = null;
                }
                catch (Exception) { }
                try
                {
                    if (_LastTrace != null)
                    {
                        _LastTrace.TerminateTrace();
                    }
                }
                catch (Exception) { }
            }

            return result;
        }

        /// <summary>
        /// Resolves a query against the target, optionally narrowed by a picked item and a cache
        /// identifier from an earlier call, and returns one matched record, projected to the
        /// requested system when needed.
        /// </summary>
        public virtual MatchResult Match(string inMatchTerm, string inQuery, bool inUseFuzzySearch, string inPickedItem, int inReturnCoordinateSystem, string inCacheID)
        {
            MatchResult result = null;
            TargetLogic target = null;
            _LastTrace = null;
            try
            {
                _Context.Reset();
                if (DiagnosticEnvironment.CaptureDiagnosticData)
                {
                    _LastTrace = CreateNewDiagnosticTrace();
                }

                if (_LastTrace != null)
                {
                    _LastTrace.InitialiseTrace(TypeOfLocatorOperation.Match, inMatchTerm, inQuery, inUseFuzzySearch, inPickedItem, inReturnCoordinateSystem, inCacheID);
                }

                if (inReturnCoordinateSystem == -1)
                {
                    inReturnCoordinateSystem = this.CoordinateSystem;
                }

                target = InstantiateTarget(inMatchTerm);

                if (target == null)
                {
                    result = new MatchResult();
                    result.ReturnedCoordinateSystem = inReturnCoordinateSystem;
                    result.TypeOfResult = MatchResultCodes.UnrecognisedTarget;
                    return result;
                }

                target.Init(_LocatorConfig, _CacheProvider, _LastTrace, _Context);
                // The picked item and cache identifier are handed to the target without checks;
                // any meaning they carry is decided there.
                result = target.Match(inQuery, inUseFuzzySearch, inPickedItem, inCacheID);

                if (_Context.HasBeenCancelled)
                {
                    if (_LastTrace != null)
                    {
                        _LastTrace.TraceMessage("Operation Cancelled.");
                    }
                    result = new MatchResult();
                    result.TypeOfResult = MatchResultCodes.OperationCancelled;
                    result.ReturnedCoordinateSystem = inReturnCoordinateSystem;
                }

                // Projection is keyed on a matched record being present, not on the result code.
                if (result.MatchedRecord != null)
                {
                    result.ReturnedCoordinateSystem = this.CoordinateSystem;
                    result.CoordinateSystemStatus = (CoordinateProjectionStatus.NotRequired);
                    if (inReturnCoordinateSystem != this.CoordinateSystem)
                    {
                        // The clone copies the type of result, custom message and score, and
                        // projects only the point and envelope columns.
                        result = CloneAndProjectMatchedRecord(result, inReturnCoordinateSystem);
                    }
                }
            }
            catch (Exception ex)
            {
                try
                {
                    if (_LastTrace != null)
                    {
                        _LastTrace.ExceptionOccured(ex);
                    }
                }
                catch (Exception) { }
                throw ex;
            }
            finally
            {
                try
                {
                    if (target != null)
                    {
                        target.Dispose();
                    }
                    target = null;
                }
                catch (Exception) { }
                try
                {
                    if (_LastTrace != null)
                    {
                        _LastTrace.TerminateTrace();
                    }
                }
                catch (Exception) { }
            }

            return result;
        }

        /// <summary>
        /// Same flow as Match without the picked item or cache identifier. The rectified record is
        /// projected through CloneAndProjectRectifyRecord when a record is present.
        /// </summary>
        public virtual RectifyResult Rectify(string inMatchTerm, string inQuery, bool inUseFuzzySearch, int inReturnCoordinateSystem)
        {
            RectifyResult result = null;
            _LastTrace = null;
            TargetLogic target = null;
            try
            {
                // As in the other operations, the cancel context is reset here, so a cancel left
                // over from an earlier operation does not affect this one.
                _Context.Reset();
                if (DiagnosticEnvironment.CaptureDiagnosticData)
                {
                    _LastTrace = CreateNewDiagnosticTrace();
                }

                if (_LastTrace != null)
                {
                    _LastTrace.InitialiseTrace(TypeOfLocatorOperation.Rectify, inMatchTerm, inQuery, inUseFuzzySearch, inReturnCoordinateSystem);
                }

                if (inReturnCoordinateSystem == -1)
                {
                    inReturnCoordinateSystem = this.CoordinateSystem;
                }

                target = InstantiateTarget(inMatchTerm);

                if (target == null)
                {
                    result = new RectifyResult();
                    result.ReturnedCoordinateSystem = inReturnCoordinateSystem;
                    result.TypeOfResult = RectifyResultCodes.UnrecognisedTarget;
                    return result;
                }

                target.Init(_LocatorConfig, _CacheProvider, _LastTrace, _Context);
                // The target returns the record to rectify against. When that record is present,
                // the code below projects it using the same rules as Match.
                result = target.Rectify(inQuery, inUseFuzzySearch);

                if (_Context.HasBeenCancelled)
                {
                    if (_LastTrace != null)
                    {
                        _LastTrace.TraceMessage("Operation Cancelled.");
                    }
                    result = new RectifyResult();
                    result.TypeOfResult = RectifyResultCodes.OperationCancelled;
                    result.ReturnedCoordinateSystem = inReturnCoordinateSystem;
                }

                if (result.MatchedRecord != null)
                {
                    result.ReturnedCoordinateSystem = this.CoordinateSystem;
                    result.CoordinateSystemStatus = (CoordinateProjectionStatus.NotRequired);
                    if (inReturnCoordinateSystem != this.CoordinateSystem)
                    {
                        result = CloneAndProjectRectifyRecord(result, inReturnCoordinateSystem);
                    }
                }
            }
            catch (Exception ex)
            {
                try
                {
                    if (_LastTrace != null)
                    {
                        _LastTrace.ExceptionOccured(ex);
                    }
                }
                catch (Exception) { }
                throw ex;
            }
            finally
            {
                try
                {
                    if (target != null)
                    {
                        target.Dispose();
                    }
                    target = null;
                }
                catch (Exception) { }
                try
                {
                    if (_LastTrace != null)
                    {
                        _LastTrace.TerminateTrace();
                    }
                }
                catch (Exception) { }
            }

            return result;
        }

        /// <summary>
        /// Finds records near a point. The point is moved into this locator's coordinate system and
        /// the radius into its units before the target runs. On the way out, table rows are
        /// projected to the requested system and the distances are converted back into the caller's
        /// units.
        /// </summary>
        public virtual ReverseGeocodeResult ReverseGeocode(string matchTerm, Point point, int inputCoordinateSystem, double maximumSearchRadius, DistanceUnits distanceUnits, int maximumCount, int returnCoordinateSystem)
        {
            // This operation does not clear the previous trace first; when diagnostics are off,
            // the trace from the last operation stays in place and is written to.
            ReverseGeocodeResult result = new ReverseGeocodeResult();
            TargetLogic target = null;
            try
            {
                _Context.Reset();
                if (DiagnosticEnvironment.CaptureDiagnosticData)
                {
                    _LastTrace = CreateNewDiagnosticTrace();
                }

                if (_LastTrace != null)
                {
                    // The trace is opened with the FetchRecord operation type.
                    _LastTrace.InitialiseTrace(TypeOfLocatorOperation.FetchRecord, matchTerm, point, inputCoordinateSystem, maximumSearchRadius, distanceUnits, maximumCount, returnCoordinateSystem);
                }

                if (returnCoordinateSystem == -1)
                {
                    returnCoordinateSystem = this.CoordinateSystem;
                }

                // An unrecognised target returns before any coordinate or unit conversion is
                // attempted.
                target = InstantiateTarget(matchTerm);

                if (target == null)
                {
                    result = new ReverseGeocodeResult();
                    result.ReturnedCoordinateSystem = returnCoordinateSystem;
                    // An unknown target is reported as a general reverse geocode failure.
                    result.TypeOfResult = ReverseGeocodeResultCodes.GeneralErrorResult;
                    return result;
                }

                // The point is converted into this locator's coordinate system only when both
                // systems are known; -1 on either side means no conversion and the point is passed
                // through as given.
                if (inputCoordinateSystem != -1 && this.CoordinateSystem != -1 && inputCoordinateSystem != this.CoordinateSystem)
                {
                    if (this.CoordinateConversion == null)
                    {
                        result = new ReverseGeocodeResult();
                        result.ReturnedCoordinateSystem = returnCoordinateSystem;
                        result.TypeOfResult = ReverseGeocodeResultCodes.InputPointCoordinateConversionFailed;
                        return result;
                    }
                    else
                    {
                        // An exception thrown by the conversion is not turned into
                        // InputPointCoordinateConversionFailed. It reaches the catch block below
                        // and is rethrown to the caller.
                        point = this.CoordinateConversion.ConvertToCoordinateSystem(point, inputCoordinateSystem, this.CoordinateSystem);
                    }
                }

                // Working copies keep the caller's original unit value available for converting
                // the distance column back later.
                DistanceUnits du = distanceUnits;
                double distance = maximumSearchRadius;
                if (du != this.Units)
                {
                    // The radius is converted from the caller's units into the locator's, and du
                    // then names the locator's units. When the caller already uses the locator's
                    // units, both values pass through unchanged.
                    distance = UnitConversion.Convert(distance, du, this.Units);
                    du = this.Units;
                }

                target.Init(_LocatorConfig, _CacheProvider, _LastTrace, _Context);

                // The target sees the point in the locator's system, the radius in the locator's
                // units, and maximumCount unchanged. Any count limit is applied inside the target.
                result = target.ReverseGeocode(point, distance, du, maximumCount);

                if (_Context.HasBeenCancelled)
                {
                    if (_LastTrace != null)
                    {
                        _LastTrace.TraceMessage("Operation Cancelled.");
                    }
                    result = new ReverseGeocodeResult();
                    // A cancelled reverse geocode is reported as a failure, since no separate
                    // cancel code is used here.
                    result.TypeOfResult = ReverseGeocodeResultCodes.GeneralErrorResult;
                    result.ReturnedCoordinateSystem = returnCoordinateSystem;
                }

                // Rows are projected and unit-converted only when the target returned a table. A
                // result without a table keeps the coordinate system already set on it.
                if (result.TableData != null)
                {
                    result.ReturnedCoordinateSystem = this.CoordinateSystem;
                    result.CoordinateSystemStatus = CoordinateProjectionStatus.NotRequired;
                    if (returnCoordinateSystem != this.CoordinateSystem)
                    {
                        result = CloneAndProjectReverseGeocodeResult(result, returnCoordinateSystem, distanceUnits);
                    }
                    // Distances in the table are in this locator's units at this point; converting
                    // back to the caller's units must happen after any projection clone, because
                    // the clone copies the distance column unchanged.
                    UpdateDistanceUnits(result.TableData, distanceUnits);
                }
            }
            catch (Exception ex)
            {
                try
                {
                    if (_LastTrace != null)
                    {
                        _LastTrace.ExceptionOccured(ex);
                    }
                }
                catch (Exception) { }
                throw ex;
            }
            finally
            {
                try
                {
                    if (target != null)
                    {
                        target.Dispose();
                    }
                    target = null;
                }
                catch (Exception) { }
                try
                {
                    if (_LastTrace != null)
                    {
                        _LastTrace.TerminateTrace();
                    }
                }
                catch (Exception) { }
            }

            return result;
        }

        /// <summary>
        /// Rewrites the distance column of each row in place. A table without that column is left
        /// untouched, so targets that return no distances need nothing extra.
        /// </summary>
        private void UpdateDistanceUnits(LocatorResultTable locatorResultTable, DistanceUnits distanceUnits)
        {
            if (locatorResultTable.Columns.ColumnExists("LH_REVERSEGEOCODE_DISTANCE"))
            {
                foreach (LocatorResultRow row in locatorResultTable.Rows)
                {
                    // Converts from this locator's units to the caller's; with the search radius
                    // converted the other way earlier, a caller asking in one unit sees distances
                    // in that same unit. Assumes every row holds a double in this column.
                    row["LH_REVERSEGEOCODE_DISTANCE"] = UnitConversion.Convert((double)row["LH_REVERSEGEOCODE_DISTANCE"], Units, distanceUnits);
                }
            }
        }

        /// <summary>
        /// Builds a new result whose point and envelope columns are converted from the system
        /// recorded on the input result to returnCoordinateSystem. The caller must set
        /// ReturnedCoordinateSystem to the locator's system before this call, because that value is
        /// used as the source system.
        /// </summary>
        private ReverseGeocodeResult CloneAndProjectReverseGeocodeResult(ReverseGeocodeResult result, int returnCoordinateSystem, DistanceUnits outputUnits)
        {
            int originalCoordinateSystem = result.ReturnedCoordinateSystem;

            // With no conversion mechanism, the result keeps the locator's system and is only
            // marked, rather than failing the call.
            if (_CoordinateConversion == null)
            {
                result.CoordinateSystemStatus = CoordinateProjectionStatus.NoProjectionEngineSupport;
                return result;
            }

            try
            {
                // Result code, duplicate count and limit information are copied as they are. Only
                // geometry changes between the input and the clone.
                ReverseGeocodeResult newResult = new ReverseGeocodeResult();

                newResult.TypeOfResult = result.TypeOfResult;
                newResult.DuplicateLocationsMaximumEnclosingCount = result.DuplicateLocationsMaximumEnclosingCount;
                newResult.Limit = result.Limit;
                newResult.LimitReason = result.LimitReason;
                newResult.CoordinateSystemStatus = CoordinateProjectionStatus.Transformed;
                newResult.ReturnedCoordinateSystem = returnCoordinateSystem;
                // A new table with the same columns is created and filled, so the target's table
                // is left unchanged.
                newResult.TableData = new LocatorResultTable(result.TableData.Columns.ToArray());  // Because we will be adding rows...
                foreach (LocatorResultRow row in result.TableData.Rows)
                {
                    // One new row is appended for each source row, so row order and count match
                    // the target's table.
                    LocatorResultRow newResultRow = newResult.TableData.Rows.InsertNewRow();
                    int colIndex = 0;
                    // Columns are walked in table order with a running index. This keeps colIndex
                    // aligned with the copied column layout of the new table.
                    foreach (LocatorColumn col in result.TableData.Columns)
                    {
                        if (col.ColumnType == LocatorColumnType.Point)
                        {
                            // Point and envelope columns are converted from the locator's system
                            // to the requested one; other columns are copied by reference.
                            newResultRow.SetValue(colIndex, _CoordinateConversion.ConvertToCoordinateSystem((Point)row.GetValue(colIndex), originalCoordinateSystem, returnCoordinateSystem));
                        }
                        else if (col.ColumnType == LocatorColumnType.Envelope)
                        {
                            newResultRow.SetValue(colIndex, _CoordinateConversion.ConvertToCoordinateSystem((Envelope)row.GetValue(colIndex), originalCoordinateSystem, returnCoordinateSystem));
                        }
                        else
                        {
                            // Non-geometry values are copied as references, so mutable objects are
                            // shared between the two tables.
                            newResultRow.SetValue(colIndex, row.GetValue(colIndex));
                        }
                        colIndex++;
                    }
                }
                return newResult;

            }

            catch (Exception)
            {
                // Any conversion failure abandons the partly built clone and returns the original,
                // unprojected result marked NotPossible.
                result.CoordinateSystemStatus = CoordinateProjectionStatus.NotPossible;
                result.ReturnedCoordinateSystem = originalCoordinateSystem;
                return result;
            }
        }

        /// <summary>
        /// Public and settable at any time. A change affects how later reverse geocodes convert the
        /// radius and the returned distances.
        /// </summary>
        public virtual Client.DistanceUnits Units
        {
            get
            {
                return this._Units;
            }
            set
            {
                _Units = value;
            }
        }

        #endregion ILocator Implementation

        #region Protected Properties

        /// <summary>
        /// Virtual, so a subclass can compute the value instead of storing it. Every operation
        /// reads it through this property.
        /// </summary>
        protected virtual int CoordinateSystem
        {
            get
            {
                return _CoordinateSystem;
            }
            set
            {
                _CoordinateSystem = value;
            }
        }

        /// <summary>
        /// Returns the live list rather than a copy, so subclasses register targets by adding to
        /// it, usually in Init.
        /// </summary>
        protected List<TargetElementDefinition> SupportedTargetElements
        {
            get
            {
                return _SupportedTargetElements;
            }
        }

        /// <summary>
        /// Override to map a match term to target logic; returning null makes every operation
        /// report an invalid target.
        /// </summary>
        protected virtual TargetLogic InstantiateTarget(string inTargetID)
        {
            // The base locator recognises no targets. Without an override, every target-based
            // operation takes its unrecognised-target or general-error branch.
            return null;
        }

        /// <summary>
        /// May be null, depending on what the constructor received.
        /// </summary>
        protected ICoordinateConversion CoordinateConversion
        {
            get
            {
                return _CoordinateConversion;
            }
        }

        /// <summary>
        /// Exposes the provider that is also handed to each target.
        /// </summary>
        protected ICacheProvider CacheProvider
        {
            get
            {
                return _CacheProvider;
            }
        }

        /// <summary>
        /// Null when no plug-in attribute led to a configuration being built, and again after
        /// Dispose has run.
        /// </summary>
        protected PlugInProperties LocatorConfiguration
        {
            get
            {
                return _LocatorConfig;
            }
        }

        #endregion Protected Properties

        #region Protected Methods

        /// <summary>
        /// Every target offers only the "Flat" style unless a subclass overrides this.
        /// </summary>
        public virtual List<string> SupportedPresentationStyles(string inTarget)
        {
            // A new list is built on each call, so callers may change it freely. The target
            // argument is ignored here.
            List<string> l = new List<string>();
            l.Add("Flat");
            return l;
        }

        #endregion Protected Methods

        #region Mergeable Locator Methods

        /// <summary>
        /// Unlike Geocode, this takes no return coordinate system and does no projection. Each row
        /// instead records the system its coordinates are in, so rows from several locators can be
        /// merged.
        /// </summary>
        public virtual MergeableResult MergeableGeocode(string inMatchTerm, string inQuery, bool inUseFuzzySearch)
        {
            MergeableResult result = null;
            TargetLogic target = null;
            _LastTrace = null;
            try
            {
                _Context.Reset();
                if (DiagnosticEnvironment.CaptureDiagnosticData)
                {
                    _LastTrace = CreateNewDiagnosticTrace();
                }

                if (_LastTrace != null)
                {
                    _LastTrace.InitialiseTrace(TypeOfLocatorOperation.MergeableGeocode, inMatchTerm, inQuery, inUseFuzzySearch);
                }

                target = InstantiateTarget(inMatchTerm);

                if (target == null)
                {
                    result = new MergeableResult();
                    result.TypeOfResult = MergeableResultCodes.UnrecognisedTarget;
                    return result;
                }

                target.Init(_LocatorConfig, _CacheProvider, _LastTrace, _Context);

                // The target result is used directly. Its table rows are changed in place by the
                // stamping loop below.
                result = target.MergeableGeocode(inQuery, inUseFuzzySearch);

                if (result.TableData != null)
                {
                    foreach (LocatorResultRow r in result.TableData.Rows)
                    {
                        // A comparison with DBNull.Value finds rows where the target left the
                        // value empty. Rows that already hold a system keep it, even if it differs
                        // from this locator's.
                        if (r["LOCATOR_COORDINATESYSTEM"] == System.DBNull.Value)
                        {
                            // Rows the target left without a coordinate system are stamped with
                            // this locator's system, so merged rows from several locators each say
                            // which system they are in.
                            r["LOCATOR_COORDINATESYSTEM"] = this.CoordinateSystem;
                        }
                    }
                }

                // The cancel check comes after the row stamping, so a cancel throws away stamped
                // rows and returns only the cancel code.
                if (_Context.HasBeenCancelled)
                {
                    if (_LastTrace != null)
                    {
                        _LastTrace.TraceMessage("Operation Cancelled.");
                    }
                    result = new MergeableResult();
                    result.TypeOfResult = MergeableResultCodes.OperationCancelled;
                }
            }
            catch (Exception ex)
            {
                try
                {
                    if (_LastTrace != null)
                    {
                        _LastTrace.ExceptionOccured(ex);
                    }
                }
                catch (Exception) { }
                throw ex;
            }
            finally
            {
                try
                {
                    if (target != null)
                    {
                        target.Dispose();
                    }
                    target = null;
                }
                catch (Exception) { }

                try
                {
                    if (_LastTrace != null)
                    {
                        _LastTrace.TerminateTrace();
                    }
                }
                catch (Exception) { }
            }

            return result;
        }

        /// <summary>
        /// Same flow as MergeableGeocode, calling the target's MergeableRectify. Empty coordinate
        /// system values in the rows are stamped with the locator's system.
        /// </summary>
        public virtual MergeableResult MergeableRectify(string inMatchTerm, string inQuery, bool inUseFuzzySearch)
        {
            MergeableResult result = null;
            _LastTrace = null;
            TargetLogic target = null;
            try
            {
                // The cancel context is reset before this operation, so an earlier cancel
                // does not stay in effect.
                _Context.Reset();
                if (DiagnosticEnvironment.CaptureDiagnosticData)
                {
                    _LastTrace = CreateNewDiagnosticTrace();
                }

                if (_LastTrace != null)
                {
                    _LastTrace.InitialiseTrace(TypeOfLocatorOperation.MergeableRectify, inMatchTerm, inQuery, inUseFuzzySearch);
                }

                target = InstantiateTarget(inMatchTerm);

                if (target == null)
                {
                    result = new MergeableResult();
                    result.TypeOfResult = MergeableResultCodes.UnrecognisedTarget;
                    return result;
                }

                target.Init(_LocatorConfig, _CacheProvider, _LastTrace, _Context);

                // The rows returned here keep the target's coordinates unprojected. Only the
                // coordinate system column is filled in.
                result = target.MergeableRectify(inQuery, inUseFuzzySearch);

                if (result.TableData != null)
                {
                    foreach (LocatorResultRow r in result.TableData.Rows)
                    {
                        if (r["LOCATOR_COORDINATESYSTEM"] == System.DBNull.Value)
                        {
                            r["LOCATOR_COORDINATESYSTEM"] = this.CoordinateSystem;
                        }
                    }
                }

                if (_Context.HasBeenCancelled)
                {
                    if (_LastTrace != null)
                    {
                        _LastTrace.TraceMessage("Operation Cancelled.");
                    }
                    result = new MergeableResult();
                    result.TypeOfResult = MergeableResultCodes.OperationCancelled;
                }
            }
            catch (Exception ex)
            {
                try
                {
                    if (_LastTrace != null)
                    {
                        _LastTrace.ExceptionOccured(ex);
                    }
                }
                catch (Exception) { }
                throw ex;
            }
            finally
            {
                try
                {
                    if (target != null)
                    {
                        target.Dispose();
                    }
                    target = null;
                }
                catch (Exception) { }

                try
                {
                    if (_LastTrace != null)
                    {
                        _LastTrace.TerminateTrace();
                    }
                }
                catch (Exception) { }
            }

            return result;
        }

        /// <summary>
        /// Same flow as MergeableGeocode, adding the picked item, cache identifier and presentation
        /// style. All three are passed to the target without checks.
        /// </summary>
        public virtual MergeableResult MergeableMatch(string inMatchTerm, string inQuery, bool inUseFuzzySearch, string inPickedItem, string inCacheID, string inPresentationStyle)
        {
            MergeableResult result = null;
            _LastTrace = null;
            TargetLogic target = null;
            try
            {
                // The cancel context is reset before this operation, so an earlier cancel
                // does not stay in effect.
                _Context.Reset();
                if (DiagnosticEnvironment.CaptureDiagnosticData)
                {
                    _LastTrace = CreateNewDiagnosticTrace();
                }

                if (_LastTrace != null)
                {
                    _LastTrace.InitialiseTrace(TypeOfLocatorOperation.MergeableMatch, inMatchTerm, inQuery, inUseFuzzySearch, inPickedItem, inCacheID, inPresentationStyle);
                }

                target = InstantiateTarget(inMatchTerm);

                if (target == null)
                {
                    result = new MergeableResult();
                    result.TypeOfResult = MergeableResultCodes.UnrecognisedTarget;
                    return result;
                }

                target.Init(_LocatorConfig, _CacheProvider, _LastTrace, _Context);
                // The presentation style is passed to the target as given.
                // SupportedPresentationStyles only offers "Flat" unless a subclass overrides it.
                result = target.MergeableMatch(inQuery, inUseFuzzySearch, inPickedItem, inCacheID, inPresentationStyle);

                if (result.TableData != null)
                {
                    foreach (LocatorResultRow r in result.TableData.Rows)
                    {
                        if (r["LOCATOR_COORDINATESYSTEM"] == System.DBNull.Value)
                        {
                            r["LOCATOR_COORDINATESYSTEM"] = this.CoordinateSystem;
                        }
                    }
                }

                if (_Context.HasBeenCancelled)
                {
                    if (_LastTrace != null)
                    {
                        _LastTrace.TraceMessage("Operation Cancelled.");
                    }
                    result = new MergeableResult();
                    result.TypeOfResult = MergeableResultCodes.OperationCancelled;
                }
            }
            catch (Exception ex)
            {
                try
                {
                    if (_LastTrace != null)
                    {
                        _LastTrace.ExceptionOccured(ex);
                    }
                }
                catch (Exception) { }
                throw ex;
            }
            finally
            {
                try
                {
                    if (target != null)
                    {
                        target.Dispose();
                    }
                    target = null;
                }
                catch (Exception) { }

                try
                {
                    if (_LastTrace != null)
                    {
                        _LastTrace.TerminateTrace();
                    }
                }
                catch (Exception) { }
            }

            return result;
        }

        #endregion Mergeable Locator Methods

        #region Coordinate System Casting Methods
        /// <summary>
        /// Returns a new MatchResult whose matched record has its point and envelope columns
        /// converted from the record's current system to inReturnCoordinateSystem. With no
        /// conversion mechanism, or on any failure, the original result comes back with a status
        /// explaining why.
        /// </summary>
        protected MatchResult CloneAndProjectMatchedRecord(MatchResult r, int inReturnCoordinateSystem)
        {
            // Must be read before any change; callers set this to the locator's system before
            // cloning.
            int originalCoordinateSystem = r.ReturnedCoordinateSystem;

            if (_CoordinateConversion == null)
            {
                r.CoordinateSystemStatus = CoordinateProjectionStatus.NoProjectionEngineSupport;
                return r;
            }

            MatchResult newResults = null;
            try
            {
                newResults = new MatchResult();
                newResults.TypeOfResult = r.TypeOfResult;
                newResults.CustomMessage = r.CustomMessage;
                newResults.CoordinateSystemStatus = CoordinateProjectionStatus.Transformed;
                newResults.ReturnedCoordinateSystem = inReturnCoordinateSystem;
                // The score is copied unchanged; projection does not affect matching quality.
                newResults.MatchedRecordScore = r.MatchedRecordScore;

                // The clone takes the same column layout, so column indexes line up between the
                // two records.
                newResults.MatchedRecord = new LocatorMatchedRecord(r.MatchedRecord.Columns.ToArray());

                int colIndex = 0;
                foreach (LocatorColumn col in r.MatchedRecord.Columns)
                {
                    if (col.ColumnType == LocatorColumnType.Point)
                    {
                        // Each geometry value is cast to Point or Envelope according to the column
                        // type. A value of another type throws and is handled by the catch block
                        // below.
                        newResults.MatchedRecord.SetValue(colIndex, _CoordinateConversion.ConvertToCoordinateSystem((Point)r.MatchedRecord.GetValue(colIndex), originalCoordinateSystem, inReturnCoordinateSystem));
                    }
                    else if (col.ColumnType == LocatorColumnType.Envelope)
                    {
                        newResults.MatchedRecord.SetValue(colIndex, _CoordinateConversion.ConvertToCoordinateSystem((Envelope)r.MatchedRecord.GetValue(colIndex), originalCoordinateSystem, inReturnCoordinateSystem));
                    }
                    else
                    {
                        newResults.MatchedRecord.SetValue(colIndex, r.MatchedRecord.GetValue(colIndex));
                    }
                    colIndex++;
                }
            }
            catch (Exception ex)
            {
                // The original record was not changed by the failed attempt, so returning it gives
                // the caller valid data in the locator's own system.
                r.CoordinateSystemStatus = CoordinateProjectionStatus.NotPossible;
                r.ReturnedCoordinateSystem = originalCoordinateSystem;
                // Only this projection method records the failure in the trace; the other
                // projection methods return without logging.
                if (_LastTrace != null)
                {
                    _LastTrace.ExceptionOccured(ex);
                }

                return r;
            }

            return newResults;
        }

        /// <summary>
        /// Same clone-and-project approach as CloneAndProjectMatchedRecord, copying the rectify
        /// score instead of the match score. A failure here is not written to the trace.
        /// </summary>
        protected RectifyResult CloneAndProjectRectifyRecord(RectifyResult r, int inReturnCoordinateSystem)
        {
            int originalCoordinateSystem = r.ReturnedCoordinateSystem;

            if (_CoordinateConversion == null)
            {
                r.CoordinateSystemStatus = CoordinateProjectionStatus.NoProjectionEngineSupport;
                return r;
            }

            RectifyResult newResults = null;
            try
            {
                newResults = new RectifyResult();
                newResults.TypeOfResult = r.TypeOfResult;
                newResults.CustomMessage = r.CustomMessage;
                newResults.CoordinateSystemStatus = CoordinateProjectionStatus.Transformed;
                newResults.ReturnedCoordinateSystem = inReturnCoordinateSystem;
                // The rectify score is copied unchanged, just as the match score is in the
                // matched-record clone.
                newResults.RectifyRecordScore = r.RectifyRecordScore;

                newResults.MatchedRecord = new LocatorMatchedRecord(r.MatchedRecord.Columns.ToArray());

                int colIndex = 0;
                foreach (LocatorColumn col in r.MatchedRecord.Columns)
                {
                    if (col.ColumnType == LocatorColumnType.Point)
                    {
                        newResults.MatchedRecord.SetValue(colIndex, _CoordinateConversion.ConvertToCoordinateSystem((Point)r.MatchedRecord.GetValue(colIndex), originalCoordinateSystem, inReturnCoordinateSystem));
                    }
                    else if (col.ColumnType == LocatorColumnType.Envelope)
                    {
                        newResults.MatchedRecord.SetValue(colIndex, _CoordinateConversion.ConvertToCoordinateSystem((Envelope)r.MatchedRecord.GetValue(colIndex), originalCoordinateSystem, inReturnCoordinateSystem));
                    }
                    else
                    {
                        newResults.MatchedRecord.SetValue(colIndex, r.MatchedRecord.GetValue(colIndex));
                    }
                    colIndex++;
                }
            }
            catch (Exception)
            {
                r.CoordinateSystemStatus = CoordinateProjectionStatus.NotPossible;
                r.ReturnedCoordinateSystem = originalCoordinateSystem;
                return r;
            }

            return newResults;
        }

        /// <summary>
        /// Converts the single geocoded point and updates the result in place. No new object is
        /// created, so the caller's reference and this method's return value are the same object.
        /// </summary>
        protected GeocodeResult CloneAndProjectGeoCodeRecord(GeocodeResult r, int inReturnCoordinateSystem)
        {
            int originalCoordinateSystem = r.ReturnedCoordinateSystem;

            if (_CoordinateConversion == null)
            {
                r.CoordinateSystemStatus = CoordinateProjectionStatus.NoProjectionEngineSupport;
                return r;
            }

            // The geocode result is updated in place rather than cloned; the point is converted
            // first, so a failed conversion leaves the location unchanged.
            try
            {
                // Conversion happens before any field is changed. If it throws, the result still
                // holds its original location and system, and only the status becomes NotPossible.
                Point p = _CoordinateConversion.ConvertToCoordinateSystem(r.GeocodedLocation, originalCoordinateSystem, inReturnCoordinateSystem);
                r.ReturnedCoordinateSystem = inReturnCoordinateSystem;
                r.CoordinateSystemStatus = CoordinateProjectionStatus.Transformed;
                r.GeocodedRecordScore = r.GeocodedRecordScore;
                r.GeocodedLocation = p;
            }
            catch (Exception)
            {
                r.CoordinateSystemStatus = CoordinateProjectionStatus.NotPossible;
                r.ReturnedCoordinateSystem = originalCoordinateSystem;
                return r;
            }
            return r;
        }

        /// <summary>
        /// Rebuilds the fetched table row by row with point and envelope columns projected. On
        /// failure, the target's table is returned unprojected and marked NotPossible.
        /// </summary>
        protected FetchRecordResult CloneAndProjectFetchedRecord(FetchRecordResult r, int inReturnCoordinateSystem)
        {
            FetchRecordResult result;

            int originalCoordinateSystem = r.ReturnedCoordinateSystem;

            if (_CoordinateConversion == null)
            {
                r.CoordinateSystemStatus = CoordinateProjectionStatus.NoProjectionEngineSupport;
                return r;
            }

            try
            {
                // Only the result code, status, system and table are set on the new result. The
                // other fields keep the values a new FetchRecordResult starts with.
                result = new FetchRecordResult();
                result.TypeOfResult = r.TypeOfResult;
                result.CoordinateSystemStatus = CoordinateProjectionStatus.Transformed;
                result.ReturnedCoordinateSystem = inReturnCoordinateSystem;
                // The fetched table is rebuilt row by row so the original stays unprojected if
                // conversion fails partway.
                result.TableData = new LocatorResultTable(r.TableData.Columns.ToArray());  // Because we will be adding rows...
                foreach (LocatorResultRow row in r.TableData.Rows)
                {
                    LocatorResultRow newResultRow = result.TableData.Rows.InsertNewRow();
                    int colIndex = 0;
                    foreach (LocatorColumn col in r.TableData.Columns)
                    {
                        if (col.ColumnType == LocatorColumnType.Point)
                        {
                            newResultRow.SetValue(colIndex, _CoordinateConversion.ConvertToCoordinateSystem((Point)row.GetValue(colIndex), originalCoordinateSystem, inReturnCoordinateSystem));
                        }
                        else if (col.ColumnType == LocatorColumnType.Envelope)
                        {
                            newResultRow.SetValue(colIndex, _CoordinateConversion.ConvertToCoordinateSystem((Envelope)row.GetValue(colIndex), originalCoordinateSystem, inReturnCoordinateSystem));
                        }
                        else
                        {
                            newResultRow.SetValue(colIndex, row.GetValue(colIndex));
                        }
                        colIndex++;
                    }
                }
            }
            catch (Exception)
            {
                r.CoordinateSystemStatus = CoordinateProjectionStatus.NotPossible;
                r.ReturnedCoordinateSystem = originalCoordinateSystem;
                return r;
            }
            return result;
        }

        #endregion Coordinate System Casting Methods

        #region Methods from IDisposable - Dispose()

        /// <summary>
        /// Public entry point of the standard dispose pattern. After disposing managed state, it
        /// stops the finalizer from running.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            // With finalization suppressed, the finalizer's Dispose(false) never runs after an
            // explicit Dispose.
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Safe to call more than once; only the first call disposes the configuration, and errors
        /// from it are swallowed.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            // The flag makes repeated calls harmless. Only the first call, with disposing true,
            // touches the configuration.
            if (!disposed)
            {
                // On the finalizer path, disposing is false, so the configuration is left alone
                // and only the flag is set.
                if (disposing)
                {
                    // Dispose of the properties....
                    if (_LocatorConfig != null)
                    {
                        try
                        {
                            _LocatorConfig.Dispose();
                        }
                        catch (Exception)
                        {
                            // Do not throw or propergate...
                        }
                        // Cleared even when the configuration's Dispose threw, so later access
                        // through LocatorConfiguration sees null.
                        _LocatorConfig = null;
                    }
                }
                disposed = true;
            }
        }

        /// <summary>
        /// Set by the first Dispose call on either path and never reset. The operations themselves
        /// do not check it.
        /// </summary>
        private bool disposed = false;

        #endregion Methods from IDisposable - Dispose()

        #region Diagnostic Logging

        /// <summary>
        /// Returns the trace of the most recent operation, or an empty string when diagnostics were
        /// off for it.
        /// </summary>
        public string LastOperationDiagnostics()
        {
            if (_LastTrace != null)
            {
                // Returns whatever the trace produced for the latest operation. Callers should
                // read it before starting the next operation on this instance, since that
                // operation replaces the trace.
                return _LastTrace.CompletedTraceData();
            }
            return "";
        }

        /// <summary>
        /// Called only when diagnostics are switched on. A subclass can override it to return a
        /// derived trace type, which is then used throughout that operation.
        /// </summary>
        protected virtual DiagnosticTrace CreateNewDiagnosticTrace()
        {
            return new DiagnosticTrace();
        }

        /// <summary>
        /// Lets subclasses read the active trace or replace it. The next operation overwrites
        /// whatever was set here.
        /// </summary>
        protected DiagnosticTrace CurrentDiagnosticTrace
        {
            get
            {
                return _LastTrace;
            }
            set
            {
                _LastTrace = value;
            }
        }

        #endregion Diagnostic Logging

        #region Cancel Operation ISupportOperationCancel

        /// <summary>
        /// Only sets the flag on the shared context; operations see it when they next check, and
        /// errors while setting it are swallowed.
        /// </summary>
        public void CancelCurrentOperation()
        {
            try
            {
                // Sets the flag on the single shared context. The running target sees it if it
                // checks the context, and the base method checks it once the target returns.
                this._Context.CancelOperation();
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Gives subclasses the same context that targets receive, so long-running subclass code
        /// can check HasBeenCancelled itself.
        /// </summary>
        protected OperationCancelContext CancelContext
        {
            get
            {
                return _Context;
            }
        }

        #endregion Cancel Operation ISupportOperationCancel


    }
}
