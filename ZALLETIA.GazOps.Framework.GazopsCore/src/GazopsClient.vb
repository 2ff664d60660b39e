''' <summary>
''' Gives callers one set of gazetteer lookups (address drill-down, postcode, place name, street,
''' record fetch, alias, geocode, capabilities, restrictions), each returning an XmlDocument. The
''' constructor decides where each call goes: to a remote SOAP service proxy, or to a local
''' AddressMatchEngine. In service mode every operation first calls CheckSecurityToken, which lazily
''' obtains a token through GetSecurityToken on first use or after expiry, then sends that token
''' with the request. If the reply's OPERATION_RESULT reads "Invalid Security Token", the operation
''' calls GetSecurityToken again and, unless that yields "FAILED", repeats the request once. Direct
''' mode skips tokens and hands envelopes, and for drill-down the cache engine, straight to the
''' engine. CacheEngine, GazFields and GazField give consumers a pluggable dataset cache and a
''' name/value field list.
''' </summary>
Public Class GazopsClient
    'The client will either be accessing a remote gazetteer service through SOAP or a local gazetteer instance direct
    'through an object

    Private mbService As Boolean
    ''' <summary>
    ''' Set only by the three direct-mode constructors, so it stays Nothing in service mode and
    ''' GazetteerInstance then returns Nothing.
    ''' </summary>
    Private mGaz As AddressMatchEngine
    ''' <summary>
    ''' Only DrillDownAddressQuery hands this to the engine; the other direct-mode calls do not use
    ''' it.
    ''' </summary>
    Private mTempcache As CacheEngine
    ''' <summary>
    ''' Created only by the service constructor; WebServiceInformation returns Nothing while this is
    ''' Nothing.
    ''' </summary>
    Private mService As gazopsweb.GazopsService
    Private mGazName As String
    ''' <summary>
    ''' Holds "" before the first acquisition, the text returned by Login, or the sentinels
    ''' "NOTREQUIRED" and "FAILED"; operations compare against "FAILED" to decide whether to call
    ''' the service at all.
    ''' </summary>
    Private mSecurityToken As String
    ''' <summary>
    ''' Created lazily by GetSecurityToken and set back to Nothing when the service reports no login
    ''' URL, so its presence tells GetSecurityToken that a login endpoint is already known.
    ''' </summary>
    Private mLoginService As gazopslogin.ZALLETIALogin
    Private msUserName As String
    Private msPassword As String
    ''' <summary>
    ''' While False, CheckSecurityToken calls GetSecurityToken unconditionally; it becomes True as
    ''' soon as GetSecurityToken starts or a token is assigned through the SecurityToken setter.
    ''' </summary>
    Private mbSecurityInitialised As Boolean
    ''' <summary>
    ''' Compared with Now by CheckSecurityToken; for "NOTREQUIRED" it is pushed 100 years ahead so
    ''' no refresh is triggered in practice.
    ''' </summary>
    Private mExpiresDate As DateTime

    Public ReadOnly Property bConfiguredAsWebService() As Boolean
        Get
            bConfiguredAsWebService = mbService
        End Get
    End Property

    ''' <summary>
    ''' The getter and setter use the same layout, expiry text then "GZTOKEN:" then the raw token,
    ''' so a value read from one client can be assigned to another to share its login. Both sides
    ''' convert the date with the current culture, so the text round-trips only under matching
    ''' culture settings.
    ''' </summary>
    Public Property SecurityToken() As String
        Get
            'Security Tokens issued by the Login Service use the structure #expires#GZTOKEN:#id#
            'But the status value can be 'NOTREQUIRED'

            'In order to determine the security tokens status and or expiry date we convert to string.
            'This results in something like '01/01/2010GZTOKEN:123456DEER989'
            '
            SecurityToken = CType(mExpiresDate, String) & "GZTOKEN:" & mSecurityToken

        End Get

        Set(ByVal Value As String)
            'Ignore an empty assignment and allow the client to acquire it's own token
            If Trim(Value) = "" Then Exit Property
            ' Text without the marker is ignored, leaving the current token, expiry and
            ' initialised flag untouched.
            If InStr(Value, "GZTOKEN") <= 0 Then Exit Property
            ' Split on the whole marker: for "01/01/2010GZTOKEN:123456DEER989" index 0 is
            ' "01/01/2010" and index 1 is "123456DEER989".
            Dim gzTokenDetails() As String = Split(Value, "GZTOKEN:")
            ' CDate throws if the prefix is not a date the current culture can parse, and then no
            ' state is changed.
            mExpiresDate = CDate(gzTokenDetails(0))
            mSecurityToken = gzTokenDetails(1)
            ' Marking the client initialised means CheckSecurityToken will leave this token alone
            ' until mExpiresDate has passed.
            mbSecurityInitialised = True
        End Set
    End Property
    ''' <summary>
    ''' Decides whether the service needs a login and, if so, logs in with the stored credentials.
    ''' The flag is set first, so CheckSecurityToken treats the client as initialised whatever the
    ''' outcome. On "FAILED", mExpiresDate keeps its earlier value, so whether the next check
    ''' retries depends on that value.
    ''' </summary>
    Private Sub GetSecurityToken()
        mbSecurityInitialised = True
        'Only if the security token hasn't yet been established, initialise the login service
        'if not required then mSecurityToken will be NOTREQUIRED

        If mLoginService Is Nothing And mSecurityToken <> "NOTREQUIRED" Then
            'Create a connection to the Loginservice only when there is a requirement to change, reinitialise or
            'amend the token
            mLoginService = New Framework.GazopsCore.gazopslogin.ZALLETIALogin
            ' Asks the gazetteer service for its login endpoint. An empty answer means the service
            ' runs without credentials.
            Dim serviceURL As String = mService.LoginServiceURL()
            ' No login service: "NOTREQUIRED" is what the service is then sent as the token, and
            ' the 100-year expiry keeps CheckSecurityToken from ever calling back in here.
            If serviceURL = "" Then
                mSecurityToken = "NOTREQUIRED"
                mLoginService = Nothing
                mExpiresDate = Now()
                mExpiresDate = mExpiresDate.AddYears(100)
                Exit Sub
            Else
                ' The proxy must point at the reported endpoint before Login below is called on
                ' it.
                mLoginService.Url = serviceURL
            End If
        ElseIf mSecurityToken = "NOTREQUIRED" Then
            ' Reached when an earlier call already found no login service; the expiry is renewed
            ' another 100 years and no login is attempted.
            mSecurityToken = "NOTREQUIRED"
            mLoginService = Nothing
            mExpiresDate = Now()
            mExpiresDate = mExpiresDate.AddYears(100)
            Exit Sub
        End If
        'Credentials have been set, validate login
        mSecurityToken = mLoginService.Login(msUserName, msPassword)
        ' Login returns "FAILED" or a token whose text before the first colon is a lifetime in
        ' minutes. For "30:abc" issued at 10:00, the expiry becomes 10:30. CInt throws if that
        ' prefix is not numeric.
        If mSecurityToken <> "FAILED" Then
            mExpiresDate = Now()
            mExpiresDate = mExpiresDate.AddMinutes(CInt(Split(mSecurityToken, ":")(0)))
        End If
    End Sub
    ''' <summary>
    ''' Runs before every service request. On first use it only acquires a token; afterwards it
    ''' re-acquires only once the expiry has passed. With the 10:30 expiry above, a call at 10:31
    ''' logs in again while a call at 10:29 does nothing.
    ''' </summary>
    Private Sub CheckSecurityToken()
        If Not mbSecurityInitialised Then GetSecurityToken() : Exit Sub
        'If there is a security token and it has expired then get a new security token
        If mExpiresDate < Now() Then
            ' Cleared before re-acquiring; GetSecurityToken sets it back to True at once, so this
            ' only marks the old token as no longer current.
            mbSecurityInitialised = False
            GetSecurityToken()
        Else
            'Security Token still valid, do nothing


        End If
    End Sub
    ''' <summary>
    ''' Service-mode constructor. It builds only the gazetteer proxy; no network call is made until
    ''' the first operation runs CheckSecurityToken.
    ''' </summary>
    Public Sub New(ByVal serviceURL As String, ByVal GazetteerName As String, ByVal username As String, ByVal password As String)
        'If a service URL is passed then the use of the client will be as a service otherwise as a direct
        'interface
        mbService = True
        mTempcache = Nothing
        ' The login proxy is not created here; GetSecurityToken creates it only if the service
        ' reports a login URL.
        mService = New gazopsweb.GazopsService
        mService.Url = serviceURL
        mGazName = GazetteerName
        'In order to use a service that has credentials, the username and password must be passed to the constructor of the class.
        'Username and password can be omitted or null strings passed in the case of an open system.
        msUserName = username
        msPassword = password
        'A reference to a GazopsLogin service will be acquired the first time a token is required.
        'at the same stage, this service will determine whether a Login service is required.  If not
        'then the security token will become "NOTREQUIRED"
        mbSecurityInitialised = False
        ' An empty token, rather than "NOTREQUIRED", makes the first GetSecurityToken ask the
        ' service whether login is needed.
        mSecurityToken = ""
    End Sub
    ''' <summary>
    ''' Direct-mode constructor that loads the engine's assembly by name and builds the named type,
    ''' passing the XML configuration to its constructor.
    ''' </summary>
    Public Sub New(ByVal assemblyName As String, ByVal AddressMatchTypeName As String, ByVal config As Xml.XmlDocument, ByVal oCacheEngine As CacheEngine)
        'If no service URL is passed then the use of the client will be as a direct
        'interface to the gazetteer object
        Dim args() As Object = {config}
        ' Assembly.Load resolves the name through the runtime's normal probing rules rather than a
        ' file path.
        Dim oAssembly As System.Reflection.Assembly = System.Reflection.Assembly.Load(assemblyName)
        ' throwOnError True makes a wrong type name throw instead of returning Nothing; ignoreCase
        ' True lets the name differ in letter case.
        Dim oType As System.Type = oAssembly.GetType(AddressMatchTypeName, True, True)
        ' The type needs a public constructor taking one XmlDocument and must derive from
        ' AddressMatchEngine; otherwise CreateInstance or CType throws and no client is built.
        mGaz = CType(System.Activator.CreateInstance(oType, args), AddressMatchEngine)
        mbService = False
        mTempcache = oCacheEngine
        'Security tokens are not required for direct mode
        mSecurityToken = ""
    End Sub
    ''' <summary>
    ''' Direct-mode constructor for an engine the caller has already built, so no reflection or
    ''' configuration document is involved.
    ''' </summary>
    Public Sub New(ByVal oGaz As AddressMatchEngine, ByVal oCacheEngine As CacheEngine)
        'This new method allows for construction of an assemblyObject externally to the GazopsCore assembly
        'and then passed to the GazopsClient
        mGaz = oGaz
        mbService = False
        mTempcache = oCacheEngine
        'Security tokens are not required for direct mode
        mSecurityToken = ""

    End Sub
    ''' <summary>
    ''' Same as the name-based constructor, except the assembly is loaded from the file formed by
    ''' joining the folder and file name.
    ''' </summary>
    Public Sub New(ByVal assemblyFileName As String, ByVal assemblyFileFolder As String, ByVal AddressMatchTypeName As String, ByVal config As Xml.XmlDocument, ByVal oCacheEngine As CacheEngine)
        'If no service URL is passed then the use of the client will be as a direct
        'interface to the gazetteer object
        Dim args() As Object = {config}
        ' LoadFrom loads the assembly from the given file path, so the assembly need not be found
        ' by the runtime's name probing.
        Dim oAssembly As System.Reflection.Assembly = System.Reflection.Assembly.LoadFrom(System.IO.Path.Combine(assemblyFileFolder, assemblyFileName))
        Dim oType As System.Type = oAssembly.GetType(AddressMatchTypeName, True, True)
        mGaz = CType(System.Activator.CreateInstance(oType, args), AddressMatchEngine)
        mbService = False
        mTempcache = oCacheEngine
        'Security tokens are not required for direct mode
        mSecurityToken = ""

    End Sub

    ''' <summary>
    ''' Service path: check the token, serialize the envelope, call the proxy, and retry once if the
    ''' server rejects the token. Direct path: call the engine with the cache. The other operations
    ''' below repeat this shape with their own arguments.
    ''' </summary>
    Public Function DrillDownAddressQuery(ByVal sAddressQueryString As String, ByVal picklistcriteria As String, ByVal singleAddressSelect As String, ByVal queryReference As String, ByVal bFuzzy As Boolean, ByVal envelope As GazopsEnvelope) As Xml.XmlDocument
        'Call the gazetteer instance to match the Address and return an XML document
        'The control over the depth of matching undertaken lies with the gazetteer

        Dim resultsDoc As Xml.XmlDocument
        If mbService Then
            ' A stored "FAILED" token short-circuits here with a reply shaped like the server's
            ' own rejection, so callers handle both cases with one check.
            CheckSecurityToken()
            If mSecurityToken = "FAILED" Then
                resultsDoc = New Xml.XmlDocument
                resultsDoc.LoadXml("<GAZOPS_DATA_REQUEST><OPERATION_RESULT>Invalid Security Token</OPERATION_RESULT></GAZOPS_DATA_REQUEST>")
                DrillDownAddressQuery = resultsDoc
                Exit Function
            End If

            Dim envelopeXML As String
            ' The proxy takes the envelope as text; with no envelope an empty string is sent.
            If envelope IsNot Nothing Then
                envelopeXML = envelope.CastToString()
            Else
                envelopeXML = ""
            End If

            resultsDoc = New Xml.XmlDocument

            ' LoadXml throws XmlException if the service's reply is not well-formed XML.
            resultsDoc.LoadXml(mService.DrillDownAddressQuery(sAddressQueryString, picklistcriteria, singleAddressSelect, queryReference, bFuzzy, mGazName, envelopeXML, mSecurityToken))
            ' The server may reject a token the client still considers unexpired. Each reply
            ' parsed here must contain this element, or InnerText is read from Nothing.
            If resultsDoc.SelectSingleNode("/GAZOPS_DATA_REQUEST/OPERATION_RESULT").InnerText = "Invalid Security Token" Then
                ' Called directly rather than through CheckSecurityToken, because the server's
                ' rejection overrides the local expiry date.
                GetSecurityToken()
                ' If the new login fails, the caller receives the server's rejection reply already
                ' loaded in resultsDoc.
                If mSecurityToken <> "FAILED" Then
                    ' Reloading the same document replaces the first reply. A second rejection is
                    ' returned as is, with no further retry.
                    resultsDoc.LoadXml(mService.DrillDownAddressQuery(sAddressQueryString, picklistcriteria, singleAddressSelect, queryReference, bFuzzy, mGazName, envelopeXML, mSecurityToken))
                End If
            End If
            DrillDownAddressQuery = resultsDoc

        Else
            ' Only this operation passes the cache engine to the local engine.
            DrillDownAddressQuery = mGaz.DrillDownAddressQuery(sAddressQueryString, picklistcriteria, singleAddressSelect, queryReference, bFuzzy, mTempcache, envelope)
        End If

    End Function
    ''' <summary>
    ''' Postcode lookup following the same token, retry and fallback sequence as
    ''' DrillDownAddressQuery.
    ''' </summary>
    Public Function PostcodeMatch(ByVal sPostcode As String, ByVal envelope As GazopsEnvelope) As Xml.XmlDocument

        Dim resultsDoc As Xml.XmlDocument
        If mbService Then
            CheckSecurityToken()
            If mSecurityToken = "FAILED" Then
                resultsDoc = New Xml.XmlDocument
                resultsDoc.LoadXml("<GAZOPS_DATA_REQUEST><OPERATION_RESULT>Invalid Security Token</OPERATION_RESULT></GAZOPS_DATA_REQUEST>")
                PostcodeMatch = resultsDoc
                Exit Function
            End If
            Dim envelopeXML As String
            If envelope IsNot Nothing Then
                envelopeXML = envelope.CastToString()
            Else
                envelopeXML = ""
            End If


            resultsDoc = New Xml.XmlDocument

            resultsDoc.LoadXml(mService.PostcodeMatch(sPostcode, mGazName, envelopeXML, mSecurityToken))
            If resultsDoc.SelectSingleNode("/GAZOPS_DATA_REQUEST/OPERATION_RESULT").InnerText = "Invalid Security Token" Then
                GetSecurityToken()
                If mSecurityToken <> "FAILED" Then
                    resultsDoc.LoadXml(mService.PostcodeMatch(sPostcode, mGazName, envelopeXML, mSecurityToken))
                End If
            End If
            PostcodeMatch = resultsDoc
        Else
            ' Direct mode calls the engine's XML-returning variant with the envelope object
            ' itself, not its serialized text.
            PostcodeMatch = mGaz.PostcodeMatchAsXML(sPostcode, envelope)
        End If
    End Function
    ''' <summary>
    ''' Place-name search. The size bounds and record limit are forwarded unchanged in both modes,
    ''' with no checking here.
    ''' </summary>
    Public Function PlaceNameMatch(ByVal sPlaceNameDescription As String, ByVal bFuzzy As Boolean, ByVal lPlaceNameSizeMax As Long, ByVal lPlaceNameSizeMin As Long, ByVal envelope As GazopsEnvelope, ByVal lMaxReturnRecords As Integer) As Xml.XmlDocument

        Dim resultsDoc As Xml.XmlDocument
        If mbService Then
            CheckSecurityToken()
            If mSecurityToken = "FAILED" Then
                resultsDoc = New Xml.XmlDocument
                resultsDoc.LoadXml("<GAZOPS_DATA_REQUEST><OPERATION_RESULT>Invalid Security Token</OPERATION_RESULT></GAZOPS_DATA_REQUEST>")
                PlaceNameMatch = resultsDoc
                Exit Function
            End If
            Dim envelopeXML As String
            If envelope IsNot Nothing Then
                envelopeXML = envelope.CastToString()
            Else
                envelopeXML = ""
            End If

            resultsDoc = New Xml.XmlDocument

            resultsDoc.LoadXml(mService.PlaceNameMatch(sPlaceNameDescription, bFuzzy, lPlaceNameSizeMax, lPlaceNameSizeMin, mGazName, envelopeXML, lMaxReturnRecords, mSecurityToken))
            If resultsDoc.SelectSingleNode("/GAZOPS_DATA_REQUEST/OPERATION_RESULT").InnerText = "Invalid Security Token" Then
                GetSecurityToken()
                If mSecurityToken <> "FAILED" Then
                    resultsDoc.LoadXml(mService.PlaceNameMatch(sPlaceNameDescription, bFuzzy, lPlaceNameSizeMax, lPlaceNameSizeMin, mGazName, envelopeXML, lMaxReturnRecords, mSecurityToken))
                End If
            End If
            PlaceNameMatch = resultsDoc
        Else
            PlaceNameMatch = mGaz.PlaceNameMatchAsXML(sPlaceNameDescription, bFuzzy, lPlaceNameSizeMax, lPlaceNameSizeMin, envelope, lMaxReturnRecords)
        End If
    End Function
    ''' <summary>
    ''' Takes no envelope, so the service call carries only the gazetteer name and token.
    ''' </summary>
    Public Function DriverCapabilities() As Xml.XmlDocument

        Dim resultsDoc As Xml.XmlDocument
        If mbService Then
            CheckSecurityToken()
            If mSecurityToken = "FAILED" Then
                resultsDoc = New Xml.XmlDocument
                resultsDoc.LoadXml("<GAZOPS_DATA_REQUEST><OPERATION_RESULT>Invalid Security Token</OPERATION_RESULT></GAZOPS_DATA_REQUEST>")
                DriverCapabilities = resultsDoc
                Exit Function
            End If

            resultsDoc = New Xml.XmlDocument

            resultsDoc.LoadXml(mService.DriverCapabilities(mGazName, mSecurityToken))
            If resultsDoc.SelectSingleNode("/GAZOPS_DATA_REQUEST/OPERATION_RESULT").InnerText = "Invalid Security Token" Then
                GetSecurityToken()
                If mSecurityToken <> "FAILED" Then
                    resultsDoc.LoadXml(mService.DriverCapabilities(mGazName, mSecurityToken))
                End If
            End If
            DriverCapabilities = resultsDoc
        Else
            DriverCapabilities = mGaz.DriverCapabilities()
        End If

    End Function
    ''' <summary>
    ''' Street search using the same retry pattern. The record limit is passed through to either the
    ''' proxy or the engine.
    ''' </summary>
    Public Function StreetMatch(ByVal sStreetDescription As String, ByVal bFuzzy As Boolean, ByVal envelope As GazopsEnvelope, ByVal lMaxReturnRecords As Integer) As Xml.XmlDocument

        Dim resultsDoc As Xml.XmlDocument
        If mbService Then
            CheckSecurityToken()
            If mSecurityToken = "FAILED" Then
                resultsDoc = New Xml.XmlDocument
                resultsDoc.LoadXml("<GAZOPS_DATA_REQUEST><OPERATION_RESULT>Invalid Security Token</OPERATION_RESULT></GAZOPS_DATA_REQUEST>")
                StreetMatch = resultsDoc
                Exit Function
            End If
            Dim envelopeXML As String
            If envelope IsNot Nothing Then
                envelopeXML = envelope.CastToString()
            Else
                envelopeXML = ""
            End If

            resultsDoc = New Xml.XmlDocument

            resultsDoc.LoadXml(mService.StreetMatch(sStreetDescription, bFuzzy, mGazName, envelopeXML, lMaxReturnRecords, mSecurityToken))
            If resultsDoc.SelectSingleNode("/GAZOPS_DATA_REQUEST/OPERATION_RESULT").InnerText = "Invalid Security Token" Then
                GetSecurityToken()
                If mSecurityToken <> "FAILED" Then
                    resultsDoc.LoadXml(mService.StreetMatch(sStreetDescription, bFuzzy, mGazName, envelopeXML, lMaxReturnRecords, mSecurityToken))
                End If
            End If
            StreetMatch = resultsDoc
        Else
            StreetMatch = mGaz.StreetMatchAsXML(sStreetDescription, bFuzzy, envelope, lMaxReturnRecords)
        End If
    End Function
    ''' <summary>
    ''' Fetches one record of the given type by id.
    ''' </summary>
    Public Function FetchRecord(ByVal recordtype As eGazopsOperationTypes, ByVal recordid As String, ByVal envelope As GazopsEnvelope) As Xml.XmlDocument

        Dim resultsDoc As Xml.XmlDocument
        If mbService Then
            CheckSecurityToken()
            If mSecurityToken = "FAILED" Then
                resultsDoc = New Xml.XmlDocument
                resultsDoc.LoadXml("<GAZOPS_DATA_REQUEST><OPERATION_RESULT>Invalid Security Token</OPERATION_RESULT></GAZOPS_DATA_REQUEST>")
                FetchRecord = resultsDoc
                Exit Function
            End If
            Dim envelopeXML As String
            If envelope IsNot Nothing Then
                envelopeXML = envelope.CastToString()
            Else
                envelopeXML = ""
            End If


            resultsDoc = New Xml.XmlDocument

            ' The proxy takes the record type as an Integer, so the enum is converted here, while
            ' the direct path below passes the enum itself.
            resultsDoc.LoadXml(mService.FetchRecord(CType(recordtype, Integer), recordid, mGazName, envelopeXML, mSecurityToken))
            If resultsDoc.SelectSingleNode("/GAZOPS_DATA_REQUEST/OPERATION_RESULT").InnerText = "Invalid Security Token" Then
                GetSecurityToken()
                If mSecurityToken <> "FAILED" Then
                    resultsDoc.LoadXml(mService.FetchRecord(CType(recordtype, Integer), recordid, mGazName, envelopeXML, mSecurityToken))
                End If
            End If
            FetchRecord = resultsDoc
        Else
            FetchRecord = mGaz.FetchRecordAsXML(recordtype, recordid, envelope)
        End If
    End Function
    ''' <summary>
    ''' Returns the aliases for a record id using the same token and retry pattern.
    ''' </summary>
    Public Function FetchAddressAlias(ByVal recordid As String, ByVal envelope As GazopsEnvelope) As Xml.XmlDocument

        Dim resultsDoc As Xml.XmlDocument
        If mbService Then
            CheckSecurityToken()
            If mSecurityToken = "FAILED" Then
                resultsDoc = New Xml.XmlDocument
                resultsDoc.LoadXml("<GAZOPS_DATA_REQUEST><OPERATION_RESULT>Invalid Security Token</OPERATION_RESULT></GAZOPS_DATA_REQUEST>")
                FetchAddressAlias = resultsDoc
                Exit Function
            End If
            Dim envelopeXML As String
            If envelope IsNot Nothing Then
                envelopeXML = envelope.CastToString()
            Else
                envelopeXML = ""
            End If
            resultsDoc = New Xml.XmlDocument
            resultsDoc.LoadXml(mService.FetchAddressAlias(recordid, mGazName, envelopeXML, mSecurityToken))
            If resultsDoc.SelectSingleNode("/GAZOPS_DATA_REQUEST/OPERATION_RESULT").InnerText = "Invalid Security Token" Then
                GetSecurityToken()
                If mSecurityToken <> "FAILED" Then
                    resultsDoc.LoadXml(mService.FetchAddressAlias(recordid, mGazName, envelopeXML, mSecurityToken))
                End If
            End If
            FetchAddressAlias = resultsDoc
        Else
            FetchAddressAlias = mGaz.FetchAddressAliasAsXML(recordid, envelope)
        End If
    End Function

    ''' <summary>
    ''' Postcode geocoding through the proxy or the local engine.
    ''' </summary>
    Public Function PostcodeGeoCode(ByVal sPostcode As String, ByVal envelope As GazopsEnvelope) As Xml.XmlDocument

        Dim resultsDoc As Xml.XmlDocument
        If mbService Then
            CheckSecurityToken()
            If mSecurityToken = "FAILED" Then
                resultsDoc = New Xml.XmlDocument
                resultsDoc.LoadXml("<GAZOPS_DATA_REQUEST><OPERATION_RESULT>Invalid Security Token</OPERATION_RESULT></GAZOPS_DATA_REQUEST>")
                PostcodeGeoCode = resultsDoc
                Exit Function
            End If
            Dim envelopeXML As String
            If envelope IsNot Nothing Then
                envelopeXML = envelope.CastToString()
            Else
                envelopeXML = ""
            End If

            resultsDoc = New Xml.XmlDocument

            resultsDoc.LoadXml(mService.PostcodeGeocode(sPostcode, mGazName, envelopeXML, mSecurityToken))
            If resultsDoc.SelectSingleNode("/GAZOPS_DATA_REQUEST/OPERATION_RESULT").InnerText = "Invalid Security Token" Then
                GetSecurityToken()
                If mSecurityToken <> "FAILED" Then
                    resultsDoc.LoadXml(mService.PostcodeGeocode(sPostcode, mGazName, envelopeXML, mSecurityToken))
                End If
            End If
            PostcodeGeoCode = resultsDoc

        Else
            PostcodeGeoCode = mGaz.PostcodeGeoCodeAsXML(sPostcode, envelope)
        End If

    End Function
    ''' <summary>
    ''' The argument order differs by path: the proxy takes the gazetteer name before the fuzzy flag
    ''' and the envelope text after it, while the engine takes the envelope before the fuzzy flag.
    ''' </summary>
    Public Function AddressGeoCodeNI(ByVal sAddress As String, ByVal envelope As GazopsEnvelope, ByVal bFuzzyMatch As Boolean) As Xml.XmlDocument

        Dim resultsDoc As Xml.XmlDocument
        If mbService Then
            CheckSecurityToken()
            If mSecurityToken = "FAILED" Then
                resultsDoc = New Xml.XmlDocument
                resultsDoc.LoadXml("<GAZOPS_DATA_REQUEST><OPERATION_RESULT>Invalid Security Token</OPERATION_RESULT></GAZOPS_DATA_REQUEST>")
                AddressGeoCodeNI = resultsDoc
                Exit Function
            End If
            Dim envelopeXML As String
            If envelope IsNot Nothing Then
                envelopeXML = envelope.CastToString()
            Else
                envelopeXML = ""
            End If


            resultsDoc = New Xml.XmlDocument

            resultsDoc.LoadXml(mService.AddressGeocodeNI(sAddress, mGazName, bFuzzyMatch, envelopeXML, mSecurityToken))
            If resultsDoc.SelectSingleNode("/GAZOPS_DATA_REQUEST/OPERATION_RESULT").InnerText = "Invalid Security Token" Then
                GetSecurityToken()
                If mSecurityToken <> "FAILED" Then
                    resultsDoc.LoadXml(mService.AddressGeocodeNI(sAddress, mGazName, bFuzzyMatch, envelopeXML, mSecurityToken))
                End If
            End If
            AddressGeoCodeNI = resultsDoc
        Else
            AddressGeoCodeNI = mGaz.AddressGeocodeNIAsXML(sAddress, envelope, bFuzzyMatch)
        End If
    End Function
    ''' <summary>
    ''' Exists only for the service. In direct mode it returns Nothing, so callers must test for
    ''' Nothing before reading the document.
    ''' </summary>
    Public Function GetServiceRestriction() As Xml.XmlDocument

        Dim resultsDoc As Xml.XmlDocument
        If Not mbService Then GetServiceRestriction = Nothing : Exit Function
        CheckSecurityToken()
        If mSecurityToken = "FAILED" Then
            resultsDoc = New Xml.XmlDocument
            resultsDoc.LoadXml("<GAZOPS_DATA_REQUEST><OPERATION_RESULT>Invalid Security Token</OPERATION_RESULT></GAZOPS_DATA_REQUEST>")
            GetServiceRestriction = resultsDoc
            Exit Function
        End If


        resultsDoc = New Xml.XmlDocument

        resultsDoc.LoadXml(mService.GetServiceRestriction(mGazName, mSecurityToken))
        If resultsDoc.SelectSingleNode("/GAZOPS_DATA_REQUEST/OPERATION_RESULT").InnerText = "Invalid Security Token" Then
            GetSecurityToken()
            If mSecurityToken <> "FAILED" Then
                resultsDoc.LoadXml(mService.GetServiceRestriction(mGazName, mSecurityToken))
            End If
        End If
        GetServiceRestriction = resultsDoc

    End Function
    ''' <summary>
    ''' Gives the proxy together with the current token, expiry, credentials and initialised flag to
    ''' a new GazopsServiceInformation. It returns Nothing in direct mode because only the service
    ''' constructor creates mService.
    ''' </summary>
    Public ReadOnly Property WebServiceInformation() As GazopsServiceInformation
        Get
            If mService Is Nothing Then
                WebServiceInformation = Nothing
            Else
                WebServiceInformation = New GazopsServiceInformation(mService, mSecurityToken, mExpiresDate, msUserName, msPassword, mbSecurityInitialised)
            End If

        End Get
    End Property

    ''' <summary>
    ''' Returns the local engine; Nothing when the client was built for the service.
    ''' </summary>
    Public ReadOnly Property GazetteerInstance() As AddressMatchEngine
        Get
            GazetteerInstance = mGaz

        End Get
    End Property

End Class

'The CacheEngine is responsible for saving and retrieving dataset objects. 
'The consumer must supply an instance of a compliant class which can read and write to a database, disk, etc.

Public MustInherit Class CacheEngine
    ''' <summary>
    ''' The client never calls these itself; it only holds the instance and hands it to the engine's
    ''' DrillDownAddressQuery, whose use of it is up to the engine.
    ''' </summary>
    Public MustOverride Function LoadDatasetFromCache(ByVal casheID As String) As System.Data.DataSet
    ''' <summary>
    ''' Returns a String, and LoadDatasetFromCache takes a String id, so implementations define how
    ''' saved datasets are found again.
    ''' </summary>
    Public MustOverride Function SaveDatasetToCache(ByVal cacheDataSet As System.Data.DataSet) As String
End Class

''' <summary>
''' Typed list of GazField built on CollectionBase. Add accepts duplicate names, and both name
''' lookups search from the end, so with duplicates the most recently added match is the one found
''' or removed.
''' </summary>
Public Class GazFields
    Inherits System.Collections.CollectionBase

    ''' <summary>
    ''' GazField's constructor is Friend, so code outside this assembly can create fields only
    ''' through this method.
    ''' </summary>
    Public Function Add(ByVal sName As String, ByVal sValue As String) As GazField
        Dim oField As New GazField(sName, sValue)
        List.Add(oField)
        Add = oField
    End Function
    ''' <summary>
    ''' Index-based access; the underlying list throws for an index outside 0 to Count - 1.
    ''' </summary>
    Public Function Item(ByVal index As Integer) As GazField
        Item = CType(List(index), GazField)
    End Function
    ''' <summary>
    ''' Removes only the last field with this name; an unknown name leaves the list unchanged.
    ''' </summary>
    Public Sub Remove(ByVal fieldName As String)
        Dim i As Integer
        For i = List.Count - 1 To 0 Step -1
            If Me.Item(i).FieldName = fieldName Then
                List.RemoveAt(i)
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns Nothing when no field has the name, so callers must test the result before reading
    ''' it.
    ''' </summary>
    Public Function Item(ByVal fieldName As String) As GazField
        Dim i As Integer
        For i = List.Count - 1 To 0 Step -1
            If Me.Item(i).FieldName = fieldName Then
                Item = Me.Item(i)
                Exit Function
            End If
        Next
        Item = Nothing
    End Function
End Class
''' <summary>
''' Name/value pair that cannot be changed once created; both values are set by the constructor
''' only.
''' </summary>
Public Class GazField
    Private mName As String
    Private mValue As String
    Friend Sub New(ByVal sName As String, ByVal sValue As String)
        mName = sName
        mValue = sValue
    End Sub
    Public ReadOnly Property FieldValue() As String
        Get
            FieldValue = mValue
        End Get
    End Property
    Public ReadOnly Property FieldName() As String
        Get
            FieldName = mName
        End Get
    End Property
End Class
