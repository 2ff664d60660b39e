''' <summary>
''' Gazetteer operations run synchronously here and report their outcome only through events.
''' ShowHelp carries help requests to outside handlers. A caller fills GazWorker's Friend fields,
''' sets OpWork and calls PerformOperation. That method calls either the gazetteer client mGaz or
''' the service-information object mGazWebInfo, wraps the answer or any exception in a
''' GazDialogResult, and raises OperationFinished with it. GazDialogResult turns raw XML, strings,
''' address nodes and errors into one object; the same optypes value that chose the call also picks
''' how its constructors parse the data.
''' </summary>
Public Class ShowHelp
    ''' <summary>
    ''' Handlers receive which help topic is wanted; the event is the only way this class delivers a
    ''' request.
    ''' </summary>
    Public Event ShowHelpRequested(ByVal DialogName As HelpStyle)
    ''' <summary>
    ''' Friend, so only code in this assembly can raise the request, while handlers may live
    ''' anywhere that can see ShowHelp.
    ''' </summary>
    Friend Sub RaiseShowHelpRequested(ByVal thedialogName As HelpStyle)
        RaiseEvent ShowHelpRequested(thedialogName)
    End Sub
    ''' <summary>
    ''' Each member has an explicit number, so reordering the members does not change the value a
    ''' handler receives.
    ''' </summary>
    Public Enum HelpStyle
        eContents = 0
        eGazServiceManager = 1
        eGazConfig = 2
        ePostcodeLookup = 3
        eStreetLookup = 4
        ePlaceLookup = 5
        ePickItem = 6
        eAddressPick = 7
    End Enum
End Class

''' <summary>
''' Holds the inputs of one operation as fields and runs it in PerformOperation; the result is never
''' returned, only raised through OperationFinished.
''' </summary>
Friend Class GazWorker
    ''' <summary>
    ''' Needed by the search, fetch and geocode cases; when it is Nothing, the restriction and
    ''' capability cases fall back to mGazWebInfo with gazID and the credentials.
    ''' </summary>
    Friend mGaz As ZALLETIA.GazOps.Framework.GazopsCore.GazopsClient
    ''' <summary>
    ''' Used for the URL, login and gazetteer-list cases, and for restriction and capability lookups
    ''' when no client is set.
    ''' </summary>
    Friend mGazWebInfo As ZALLETIA.GazOps.Framework.GazopsCore.GazopsServiceInformation
    ''' <summary>
    ''' Free-text query for drill-down, street, place and address-geocode operations.
    ''' </summary>
    Friend msAddressQueryString As String
    Friend msPickCriteria As String
    ''' <summary>
    ''' Despite its name, this holds the postcode for the postcode match and postcode geocode cases,
    ''' as well as the single-select value for drill-down.
    ''' </summary>
    Friend msSingleAddressSelect As String
    Friend msQueryReference As String
    ''' <summary>
    ''' Passed as the fuzzy flag to drill-down, street, place and address geocode; the other cases
    ''' ignore it.
    ''' </summary>
    Friend mbfuzzy As Boolean
    Friend oException As Exception
    Friend msUser As String
    Friend msPassword As String
    ''' <summary>
    ''' Used only by the place search, which passes the maximum before the minimum.
    ''' </summary>
    Friend mlTownMinSize As Long
    Friend mlTownMaxSize As Long
    Friend oXML As String
    ''' <summary>
    ''' Row limit used only by the street and place searches.
    ''' </summary>
    Friend mlMaxReturnRecords As Integer
    ''' <summary>
    ''' Record key for eFetch and eAlias.
    ''' </summary>
    Friend msFetchID As String
    Friend meFetchType As framework.Gazopscore.eGazopsOperationTypes
    Friend OpWork As optypes
    Friend oEnvelope As ZALLETIA.GazOps.Framework.GazopsCore.GazopsEnvelope
    ''' <summary>
    ''' Gazetteer to query for restrictions and capabilities, and the ID that eLoginListItemRestrict
    ''' looks for in the listed gazetteers.
    ''' </summary>
    Friend gazID As String
    Private mResult As GazDialogResult
    ''' <summary>
    ''' Raised once per call in normal flow. The raises sit inside the Try, so if a handler throws,
    ''' the Catch clauses below raise the event a second time with an error result.
    ''' </summary>
    Friend Event OperationFinished(ByVal result As GazDialogResult)
    ''' <summary>
    ''' Reads only the fields set beforehand and takes no arguments. Failures of the service calls,
    ''' or of GazDialogResult constructors such as LoadXml, are all turned into error results rather
    ''' than thrown to the caller.
    ''' </summary>
    Public Sub PerformOperation()
        Try
            Select Case OpWork

                Case optypes.eFetch
                    ' The returned value and OpWork choose a GazDialogResult constructor by type;
                    ' a string result goes through the (String, optypes) overload, which loads it
                    ' as XML for this op.
                    RaiseEvent OperationFinished(New GazDialogResult(mGaz.FetchRecord(meFetchType, msFetchID, oEnvelope), OpWork))

                Case optypes.eDrill
                    RaiseEvent OperationFinished(New GazDialogResult(mGaz.DrillDownAddressQuery(msAddressQueryString, msPickCriteria, msSingleAddressSelect, msQueryReference, mbfuzzy, oEnvelope), OpWork))

                Case optypes.eAlias
                    RaiseEvent OperationFinished(New GazDialogResult(mGaz.FetchAddressAlias(msFetchID, oEnvelope), OpWork))

                Case optypes.ePostcode
                    ' The postcode comes from msSingleAddressSelect, not from
                    ' msAddressQueryString.
                    RaiseEvent OperationFinished(New GazDialogResult(mGaz.PostcodeMatch(msSingleAddressSelect, oEnvelope), OpWork))

                Case optypes.eStreet
                    RaiseEvent OperationFinished(New GazDialogResult(mGaz.StreetMatch(msAddressQueryString, mbfuzzy, oEnvelope, mlMaxReturnRecords), OpWork))

                Case optypes.ePlace
                    ' The argument order is max size, then min size, then envelope and row limit.
                    RaiseEvent OperationFinished(New GazDialogResult(mGaz.PlaceNameMatch(msAddressQueryString, mbfuzzy, mlTownMaxSize, mlTownMinSize, oEnvelope, mlMaxReturnRecords), OpWork))

                Case optypes.eGeoCodepostcode
                    RaiseEvent OperationFinished(New GazDialogResult(mGaz.PostcodeGeoCode(msSingleAddressSelect, oEnvelope), OpWork))

                Case optypes.eGeocodeAddress
                    ' The fuzzy flag comes last in this call, unlike the street and place
                    ' searches.
                    RaiseEvent OperationFinished(New GazDialogResult(mGaz.AddressGeoCodeNI(msAddressQueryString, oEnvelope, mbfuzzy), OpWork))

                Case optypes.eSubscribeURL
                    ' With op eSubscribeURL or eLoginURL, the String constructor stores the text
                    ' as an eString result instead of parsing it as XML.
                    RaiseEvent OperationFinished(New GazDialogResult(mGazWebInfo.SubscriptionInformationURL(), OpWork))

                Case optypes.eLoginURL
                    RaiseEvent OperationFinished(New GazDialogResult(mGazWebInfo.LoginServiceURL(), OpWork))

                Case optypes.eServiceRestrict
                    ' Without a client, the service-information object is asked for gazID with the
                    ' user's credentials. With a client, its restriction collection is indexed by
                    ' gazID.
                    If mGaz Is Nothing Then
                        RaiseEvent OperationFinished(New GazDialogResult(mGazWebInfo.GetServiceRestriction(gazID, msUser, msPassword), OpWork))
                    Else
                        RaiseEvent OperationFinished(New GazDialogResult(mGaz.GetServiceRestriction().Item(gazID), OpWork))
                    End If

                Case optypes.eDriverCapabilities
                    ' The client overload needs no gazetteer ID or credentials.
                    If mGaz Is Nothing Then
                        RaiseEvent OperationFinished(New GazDialogResult(mGazWebInfo.DriverCapabilities(gazID, msUser, msPassword), OpWork))
                    Else
                        RaiseEvent OperationFinished(New GazDialogResult(mGaz.DriverCapabilities, OpWork))
                    End If

                Case optypes.eRestrictAndCapabilities
                    ' Both documents always come from the same source. The client path passes the
                    ' whole restriction set, not the gazID item. The result code is eInternal.
                    If Not mGaz Is Nothing Then
                        RaiseEvent OperationFinished(New GazDialogResult(mGaz.DriverCapabilities, mGaz.GetServiceRestriction(), OpWork))
                    Else
                        RaiseEvent OperationFinished(New GazDialogResult(mGazWebInfo.DriverCapabilities(gazID, msUser, msPassword), mGazWebInfo.GetServiceRestriction(gazID, msUser, msPassword), OpWork))
                    End If

                Case optypes.eLoginListRestrict
                    ' A failed login yields mbLoginOK False with no list, restriction, ID or
                    ' capabilities.
                    If Not mGazWebInfo.CheckLogin(msUser, msPassword) Then
                        RaiseEvent OperationFinished(New GazDialogResult(False, Nothing, Nothing, "", Nothing))
                        Exit Sub
                    End If
                    Dim listgaz As Xml.XmlDocument = mGazWebInfo.ListGazetteers()
                    ' A logged-in user with no list gets mbLoginOK True and everything else empty.
                    If listgaz Is Nothing Then
                        RaiseEvent OperationFinished(New GazDialogResult(True, Nothing, Nothing, "", Nothing))
                        Exit Sub
                    End If
                    ' A list with no GAZETTEER elements is returned without restriction data.
                    If listgaz.SelectNodes("//GAZETTEER").Count = 0 Then
                        RaiseEvent OperationFinished(New GazDialogResult(True, listgaz, Nothing, "", Nothing))
                        Exit Sub
                    End If
                    ' The first listed gazetteer is chosen. For a list holding gazetteers A then
                    ' B, restrictions and capabilities are fetched for A and A's ID goes into the
                    ' result. A first entry without GAZ_ID throws here and ends in the general
                    ' Catch.
                    Dim firstGazId As String = listgaz.SelectNodes("//GAZETTEER").Item(0).SelectSingleNode("GAZ_ID").InnerText
                    Dim serviceRestrict As Xml.XmlDocument = mGazWebInfo.GetServiceRestriction(firstGazId, msUser, msPassword)
                    Dim driverCapab As Xml.XmlDocument = mGazWebInfo.DriverCapabilities(firstGazId, msUser, msPassword)
                    RaiseEvent OperationFinished(New GazDialogResult(True, listgaz, serviceRestrict, firstGazId, driverCapab))

                Case optypes.eLoginListItemRestrict

                    ' Runs the same login and list checks as eLoginListRestrict, but uses the
                    ' caller's gazID instead of the first listed one.
                    If Not mGazWebInfo.CheckLogin(msUser, msPassword) Then
                        RaiseEvent OperationFinished(New GazDialogResult(False, Nothing, Nothing, "", Nothing))
                        Exit Sub
                    End If
                    Dim listgaz As Xml.XmlDocument = mGazWebInfo.ListGazetteers()
                    If listgaz Is Nothing Then
                        RaiseEvent OperationFinished(New GazDialogResult(True, Nothing, Nothing, "", Nothing))
                        Exit Sub
                    End If
                    If listgaz.SelectNodes("//GAZETTEER").Count = 0 Then
                        RaiseEvent OperationFinished(New GazDialogResult(True, listgaz, Nothing, "", Nothing))
                        Exit Sub
                    End If
                    Dim gazFound As Boolean = False
                    ' Compares with case-sensitive string equality and keeps scanning after a
                    ' match; a duplicate ID just sets the flag again.
                    For Each gazIdNode As Xml.XmlNode In listgaz.SelectNodes("//GAZETTEER/GAZ_ID")
                        If gazIdNode.InnerText = gazID Then gazFound = True
                    Next
                    ' When gazID is not listed, the result carries the list but an empty gazetteer
                    ' ID and no restriction or capabilities.
                    If Not gazFound Then
                        RaiseEvent OperationFinished(New GazDialogResult(True, listgaz, Nothing, "", Nothing))
                        Exit Sub
                    End If

                    Dim serviceRestrict As Xml.XmlDocument = mGazWebInfo.GetServiceRestriction(gazID, msUser, msPassword)
                    Dim driverCapab As Xml.XmlDocument = mGazWebInfo.DriverCapabilities(gazID, msUser, msPassword)
                    RaiseEvent OperationFinished(New GazDialogResult(True, listgaz, serviceRestrict, gazID, driverCapab))

            End Select
        Catch ex As System.Net.WebException
            ' Network failures are marked eConnectionError so they can be told apart from service
            ' errors.
            RaiseEvent OperationFinished(New GazDialogResult(ex, GazDialogResult.OpResult.eConnectionError))
        Catch spx As System.Web.Services.Protocols.SoapException
            ' A SOAP fault wrapping a WebException is also a connection error, reported with the
            ' inner exception's message and stack. Any other fault becomes eErrorOccured with the
            ' SOAP message.
            If Not spx.InnerException Is Nothing Then
                If TypeOf spx.InnerException Is System.Net.WebException Then
                    RaiseEvent OperationFinished(New GazDialogResult(spx.InnerException, GazDialogResult.OpResult.eConnectionError))
                Else
                    RaiseEvent OperationFinished(New GazDialogResult(spx))
                End If
            Else
                RaiseEvent OperationFinished(New GazDialogResult(spx))
            End If
        Catch ex As Exception
            ' Anything else, including XML parse errors and missing nodes, becomes eErrorOccured.
            RaiseEvent OperationFinished(New GazDialogResult(ex))
        End Try
    End Sub
    ''' <summary>
    ''' Selects both the service call in PerformOperation and the parsing branch in the
    ''' GazDialogResult constructors.
    ''' </summary>
    Friend Enum optypes
        eFetch
        eDrill
        eAlias
        ePostcode
        eStreet
        ePlace
        eGeoCodepostcode
        eGeocodeAddress
        eSubscribeURL
        eLoginURL
        eServiceRestrict
        eDriverCapabilities
        eLoginListRestrict
        eLoginListItemRestrict
        eRestrictAndCapabilities
    End Enum
End Class

''' <summary>
''' One result object whose meaning depends on ResultCode. Raw XML, string, login/list, error and
''' parsed-address results each fill a different subset of fields and leave the rest Nothing or
''' zero.
''' </summary>
Public Class GazDialogResult
    Private moXML As Xml.XmlDocument
    Private mresultType As OpResult
    Private msresult As String
    Private msError As String
    Private msErrorStack As String
    Private mFields As ZALLETIA.GazOps.Framework.GazopsCore.GazFields
    ''' <summary>
    ''' Friend and writable, so assembly code can change the score after construction; MatchScore
    ''' reads it.
    ''' </summary>
    Friend mdMatchScore As Double
    Private msUniqueID As String
    Private msFormattedAddress As String
    Private mLocEnv As ZALLETIA.GazOps.Framework.GazopsCore.GazopsEnvelope
    Private mLocation As ZALLETIA.GazOps.Framework.GazopsCore.GazopsPoint
    ''' <summary>
    ''' These login and list fields are read by assembly code directly; no public property exposes
    ''' them.
    ''' </summary>
    Friend mbLoginOK As Boolean
    Friend mlistGaz As Xml.XmlDocument
    Friend mserviceRestrict As Xml.XmlDocument
    Friend mGazid As String
    Friend oDriverCapab As Xml.XmlDocument

    ''' <summary>
    ''' Used only by the login-and-list cases. The result code is eInternal whether or not the login
    ''' succeeded, so callers must check mbLoginOK.
    ''' </summary>
    Friend Sub New(ByVal bLoginOK As Boolean, ByVal listGaz As Xml.XmlDocument, ByVal serviceRestrict As Xml.XmlDocument, ByVal gazid As String, ByVal drivercapab As Xml.XmlDocument)
        mresultType = OpResult.eInternal
        Me.mbLoginOK = bLoginOK
        mlistGaz = listGaz
        mserviceRestrict = serviceRestrict
        mGazid = gazid
        oDriverCapab = drivercapab
    End Sub
    ''' <summary>
    ''' Leaves mbLoginOK False and mlistGaz and mGazid Nothing; only the two documents are set.
    ''' </summary>
    Friend Sub New(ByVal drivercapab As Xml.XmlDocument, ByVal servicerestrict As Xml.XmlDocument, ByVal op As GazWorker.optypes)
        mresultType = OpResult.eInternal
        oDriverCapab = drivercapab
        mserviceRestrict = servicerestrict
    End Sub
    ''' <summary>
    ''' URL ops keep the text as-is under eString. Every other op parses it with LoadXml, which
    ''' throws on empty or malformed text; inside PerformOperation that becomes an eErrorOccured
    ''' result.
    ''' </summary>
    Friend Sub New(ByVal sResult As String, ByVal op As GazWorker.optypes)
        Select Case op
            Case GazWorker.optypes.eSubscribeURL, GazWorker.optypes.eLoginURL
                mresultType = OpResult.eString
                moXML = Nothing
                msresult = sResult
            Case Else
                moXML = New Xml.XmlDocument
                moXML.LoadXml(sResult)
                mresultType = OpResult.eRawXML
        End Select
    End Sub
    ''' <summary>
    ''' Stores the document as given and marks it eRawXML regardless of op.
    ''' </summary>
    Friend Sub New(ByVal xmlDoc As Xml.XmlDocument, ByVal op As GazWorker.optypes)

        moXML = xmlDoc

        mresultType = OpResult.eRawXML
    End Sub

    ''' <summary>
    ''' Keeps only the message and stack trace, not the exception object.
    ''' </summary>
    Friend Sub New(ByVal ex As Exception)
        mresultType = OpResult.eErrorOccured
        msError = ex.Message
        msErrorStack = ex.StackTrace
    End Sub
    ''' <summary>
    ''' Lets the caller pick the code, as PerformOperation does with eConnectionError.
    ''' </summary>
    Friend Sub New(ByVal ex As Exception, ByVal result As OpResult)
        mresultType = result
        msError = ex.Message
        msErrorStack = ex.StackTrace
    End Sub
    Friend Sub New(ByVal result As OpResult)
        mresultType = result
    End Sub
    ''' <summary>
    ''' The message goes into msError, so ErrorMessage returns it as if it were an exception
    ''' message.
    ''' </summary>
    Friend Sub New(ByVal result As OpResult, ByVal sMessage As String)
        mresultType = result
        msError = sMessage
    End Sub

    ''' <summary>
    ''' Parses one address node into named fields, keyed by op. For any op other than the four
    ''' handled, only the eSuccess code is set and Fields stays Nothing.
    ''' </summary>
    Friend Sub New(ByVal addressnode As Xml.XmlNode, ByVal op As GazWorker.optypes)
        mresultType = OpResult.eSuccess
        Select Case op
            Case GazWorker.optypes.eDrill
                mFields = New ZALLETIA.GazOps.Framework.GazopsCore.GazFields
                Dim fieldNode As Xml.XmlNode
                ' Each F element holds a name N and value V. A V carrying a tp attribute keeps its
                ' inner markup; otherwise only its text is stored.
                For Each fieldNode In addressnode.SelectNodes(".//F")
                    If fieldNode.SelectSingleNode("V").Attributes.GetNamedItem("tp") Is Nothing Then
                        mFields.Add(fieldNode.SelectSingleNode("N").InnerText, fieldNode.SelectSingleNode("V").InnerText)
                    Else
                        mFields.Add(fieldNode.SelectSingleNode("N").InnerText, fieldNode.SelectSingleNode("V").InnerXml)
                    End If
                Next
                msFormattedAddress = ""
                ' Joins the ADDLINE values with newlines. ADDLINEs "1 High St" and "Town" give "1
                ' High St", a newline, then "Town". With no ADDLINEs the result is empty.
                For Each fieldNode In addressnode.SelectNodes(".//F[N='GAZOPS_FORMATTED_ADDRESS']/V/ADDLINE")
                    If msFormattedAddress <> "" Then msFormattedAddress = msFormattedAddress & vbNewLine
                    msFormattedAddress = msFormattedAddress & fieldNode.InnerText
                Next
                ' Replaces the entry added by the loop above so that the field holds the joined
                ' lines instead of the raw value.
                mFields.Remove("GAZOPS_FORMATTED_ADDRESS")
                mFields.Add("GAZOPS_FORMATTED_ADDRESS", msFormattedAddress)
                ' The score is read with the invariant culture, as the service writes it. It throws
                ' on an empty or non-numeric score, and that error propagates out of the constructor.
                mdMatchScore = Double.Parse(mFields.Item("GAZOPS_SCORE").FieldValue, System.Globalization.CultureInfo.InvariantCulture)
                msUniqueID = mFields.Item("GAZOPS_UNIQUE_ID").FieldValue
                ' Runs after the score parse, so a bad score fails the constructor before any
                ' location is set.
                MakePoint(mFields.Item("GAZOPS_EASTING").FieldValue, mFields.Item("GAZOPS_NORTHING").FieldValue)
                MakeEnvelopeIfExists()
            Case GazWorker.optypes.ePostcode
                mFields = New ZALLETIA.GazOps.Framework.GazopsCore.GazFields
                ' An XPath starting with // searches the whole owner document, not only
                ' addressnode, so the first such element in the document is taken.
                mFields.Add("GAZOPS_EASTING", addressnode.SelectSingleNode("//GAZOPS_EASTING").InnerText)
                mFields.Add("GAZOPS_NORTHING", addressnode.SelectSingleNode("//GAZOPS_NORTHING").InnerText)
                mFields.Add("POSTCODE", addressnode.SelectSingleNode("//POSTCODE").InnerText)
                MakePoint(mFields.Item("GAZOPS_EASTING").FieldValue, mFields.Item("GAZOPS_NORTHING").FieldValue)
                ' Postcode results use the postcode as their unique ID and never set MatchScore or
                ' FormattedAddress, which stay 0 and Nothing.
                msUniqueID = mFields.Item("POSTCODE").FieldValue
                Dim fieldNode As Xml.XmlNode
                Dim fieldname As String
                For Each fieldNode In addressnode.SelectNodes(".//FIELDS/F")
                    fieldname = fieldNode.SelectSingleNode("N").InnerText
                    ' The three fields already added above are skipped so they are not added
                    ' twice.
                    If fieldname = "GAZOPS_EASTING" OrElse fieldname = "POSTCODE" Then
                    ElseIf fieldname = "GAZOPS_NORTHING" Then
                    Else
                        If fieldNode.SelectSingleNode("V").Attributes.GetNamedItem("tp") Is Nothing Then
                            mFields.Add(fieldNode.SelectSingleNode("N").InnerText, fieldNode.SelectSingleNode("V").InnerText)
                        Else
                            mFields.Add(fieldNode.SelectSingleNode("N").InnerText, fieldNode.SelectSingleNode("V").InnerXml)
                        End If
                    End If
                Next
                MakeEnvelopeIfExists()
            Case GazWorker.optypes.eStreet
                mFields = New ZALLETIA.GazOps.Framework.GazopsCore.GazFields

                Dim fieldNode As Xml.XmlNode
                ' Street results are flat: each child element's name becomes a field name and its
                ' text the value, with no F/N/V structure or tp handling.
                For Each fieldNode In addressnode.ChildNodes
                    mFields.Add(fieldNode.Name, fieldNode.InnerText)
                Next
                ' The service marks line breaks as "!![LF]!!". "High St!![LF]!!Town" becomes two
                ' lines.
                msFormattedAddress = Replace(mFields.Item("DESCRIPTION").FieldValue, "!![LF]!!", ControlChars.NewLine)
                ' Invariant parsing reads "87.5" as 87.5 even under a culture whose decimal
                ' separator is a comma.
                mdMatchScore = Double.Parse(mFields.Item("SCORE").FieldValue, System.Globalization.CultureInfo.InvariantCulture)
                msUniqueID = mFields.Item("IDENTITY").FieldValue
                MakeEnvelopeIfExists()
                MakePoint(mFields.Item("GAZOPS_EASTING").FieldValue, mFields.Item("GAZOPS_NORTHING").FieldValue)
            ' Same flat layout and field names as the street branch.
            Case GazWorker.optypes.ePlace
                mFields = New ZALLETIA.GazOps.Framework.GazopsCore.GazFields

                Dim fieldNode As Xml.XmlNode
                For Each fieldNode In addressnode.ChildNodes
                    mFields.Add(fieldNode.Name, fieldNode.InnerText)
                Next
                msFormattedAddress = Replace(mFields.Item("DESCRIPTION").FieldValue, "!![LF]!!", ControlChars.NewLine)
                mdMatchScore = Double.Parse(mFields.Item("SCORE").FieldValue, System.Globalization.CultureInfo.InvariantCulture)
                msUniqueID = mFields.Item("IDENTITY").FieldValue
                MakeEnvelopeIfExists()
                MakePoint(mFields.Item("GAZOPS_EASTING").FieldValue, mFields.Item("GAZOPS_NORTHING").FieldValue)
        End Select
    End Sub
    ''' <summary>
    ''' Parsing is chosen by subfetchtype; op is not consulted. The score comes from the caller
    ''' instead of the XML, and the description is read from GAZOPS_DESCRIPTION instead of
    ''' DESCRIPTION.
    ''' </summary>
    Friend Sub New(ByVal addressnode As Xml.XmlNode, ByVal op As GazWorker.optypes, ByVal subfetchtype As GazWorker.optypes, ByVal score As Double)
        mresultType = OpResult.eSuccess
        Select Case subfetchtype
            Case GazWorker.optypes.eStreet
                mFields = New ZALLETIA.GazOps.Framework.GazopsCore.GazFields
                Dim fieldNode As Xml.XmlNode
                For Each fieldNode In addressnode.SelectNodes(".//F")
                    If fieldNode.SelectSingleNode("V").Attributes.GetNamedItem("tp") Is Nothing Then
                        mFields.Add(fieldNode.SelectSingleNode("N").InnerText, fieldNode.SelectSingleNode("V").InnerText)
                    Else
                        mFields.Add(fieldNode.SelectSingleNode("N").InnerText, fieldNode.SelectSingleNode("V").InnerXml)
                    End If
                Next
                msFormattedAddress = Replace(mFields.Item("GAZOPS_DESCRIPTION").FieldValue, "!![LF]!!", ControlChars.NewLine)
                ' The caller's score is stored unchanged; no range is checked.
                mdMatchScore = score
                msUniqueID = mFields.Item("GAZOPS_UNIQUE_ID").FieldValue
                MakeEnvelopeIfExists()
                MakePoint(mFields.Item("GAZOPS_EASTING").FieldValue, mFields.Item("GAZOPS_NORTHING").FieldValue)
            Case GazWorker.optypes.ePlace
                mFields = New ZALLETIA.GazOps.Framework.GazopsCore.GazFields
                Dim fieldNode As Xml.XmlNode
                For Each fieldNode In addressnode.SelectNodes(".//F")
                    If fieldNode.SelectSingleNode("V").Attributes.GetNamedItem("tp") Is Nothing Then
                        mFields.Add(fieldNode.SelectSingleNode("N").InnerText, fieldNode.SelectSingleNode("V").InnerText)
                    Else
                        mFields.Add(fieldNode.SelectSingleNode("N").InnerText, fieldNode.SelectSingleNode("V").InnerXml)
                    End If
                Next
                msFormattedAddress = Replace(mFields.Item("GAZOPS_DESCRIPTION").FieldValue, "!![LF]!!", ControlChars.NewLine)
                mdMatchScore = score
                msUniqueID = mFields.Item("GAZOPS_UNIQUE_ID").FieldValue
                MakeEnvelopeIfExists()
                MakePoint(mFields.Item("GAZOPS_EASTING").FieldValue, mFields.Item("GAZOPS_NORTHING").FieldValue)
        End Select
    End Sub

    ''' <summary>
    ''' Values are explicit, with 1 to 6 absent. In this file, PerformOperation produces only
    ''' eRawXML, eString, eInternal, eErrorOccured and eConnectionError; the address constructors
    ''' produce eSuccess, and other codes arrive only through the OpResult constructors.
    ''' </summary>
    Public Enum OpResult
        eErrorOccured = 0
        eRawXML = 7
        eString = 8
        eInternal = 9
        eCancelled = 10
        eSuccess = 11
        eNoMatchFound = 12
        eNotSubscribed = 13
        eInvalidSecurityToken = 14
        eInsufficientClicks = 15
        eUnsupported = 16
        eConnectionError = 17
        eCustomMessage = 18
    End Enum

    ReadOnly Property ResultCode() As OpResult
        Get
            Return mresultType
        End Get
    End Property

    ''' <summary>
    ''' Returns the serialized document, or an empty string for results that hold no XML.
    ''' </summary>
    ReadOnly Property ResultXMLRaw() As String
        Get
            If Not moXML Is Nothing Then
                Return moXML.OuterXml
            Else
                Return ""
            End If
        End Get
    End Property
    Friend ReadOnly Property ResultXML() As Xml.XmlDocument
        Get
            Return moXML
        End Get
    End Property
    ReadOnly Property ErrorStack() As String
        Get
            Return msErrorStack
        End Get
    End Property
    ReadOnly Property ErrorMessage() As String
        Get
            Return msError
        End Get
    End Property
    ''' <summary>
    ''' Nothing unless an address constructor handled the given op.
    ''' </summary>
    ReadOnly Property Fields() As ZALLETIA.GazOps.Framework.GazopsCore.GazFields
        Get
            Return mFields
        End Get
    End Property
    ''' <summary>
    ''' Nothing unless all four GAZOPS_MIN/MAX bounds were present and numeric.
    ''' </summary>
    ReadOnly Property LocationEnvelope() As ZALLETIA.GazOps.Framework.GazopsCore.GazopsEnvelope
        Get
            Return mLocEnv
        End Get
    End Property
    ReadOnly Property Location() As ZALLETIA.GazOps.Framework.GazopsCore.GazopsPoint
        Get
            Return mLocation
        End Get
    End Property

    ReadOnly Property MatchScore() As Double
        Get
            Return mdMatchScore
        End Get
    End Property
    ReadOnly Property FormattedAddress() As String
        Get
            Return msFormattedAddress
        End Get
    End Property
    ReadOnly Property UniqueID() As String
        Get
            Return msUniqueID
        End Get
    End Property

    ''' <summary>
    ''' Reads through the Fields property, so mFields must be filled first. Any missing or
    ''' unparsable bound is swallowed, leaving LocationEnvelope Nothing instead of failing the
    ''' constructor.
    ''' </summary>
    Private Sub MakeEnvelopeIfExists()
        Try
            Dim er As New ZALLETIA.GazOps.Framework.GazopsCore.GazopsEnvelope
            er = New ZALLETIA.GazOps.Framework.GazopsCore.GazopsEnvelope()
            er.MinX = Double.Parse(Fields.Item("GAZOPS_MINX").FieldValue, System.Globalization.CultureInfo.InvariantCulture)
            er.MaxX = Double.Parse(Fields.Item("GAZOPS_MAXX").FieldValue, System.Globalization.CultureInfo.InvariantCulture)
            er.MinY = Double.Parse(Fields.Item("GAZOPS_MINY").FieldValue, System.Globalization.CultureInfo.InvariantCulture)
            er.MaxY = Double.Parse(Fields.Item("GAZOPS_MAXY").FieldValue, System.Globalization.CultureInfo.InvariantCulture)
            ' Assigned only after all four parses succeed, so a partly filled envelope is never
            ' kept.
            mLocEnv = er
        Catch ex As Exception
            mLocEnv = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' If either coordinate is empty, Location stays Nothing. A non-empty, non-numeric value still
    ''' throws from Double.Parse.
    ''' </summary>
    Private Sub MakePoint(ByVal easting As String, ByVal northing As String)
        If easting = "" Or northing = "" Then
        Else
            ' Parsed with the invariant culture: "530000.5" and "180000" become a point at
            ' 530000.5, 180000.
            mLocation = New ZALLETIA.GazOps.Framework.GazopsCore.GazopsPoint(Double.Parse(easting, System.Globalization.CultureInfo.InvariantCulture), Double.Parse(northing, System.Globalization.CultureInfo.InvariantCulture))
        End If
    End Sub
End Class
