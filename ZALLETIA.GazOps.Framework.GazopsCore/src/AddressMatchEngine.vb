''' <summary>
''' Defines the contract a gazetteer lookup backend fulfils: free-text address, postcode, street and
''' place-name matching, record and alias fetches, and geocoding. Most lookups come in pairs, one
''' returning a DataSet and an AsXML twin returning an XmlDocument. Every method except
''' DriverCapabilities takes a GazopsEnvelope alongside its query. Record fetches are keyed by the
''' eGazopsOperationTypes enum declared below, and DrillDownAddressQuery alone is handed a
''' CacheEngine.
''' </summary>
Public Interface AddressMatchEngine

    Function AddressMatch(ByVal sAddressString As String, ByVal bFuzzyMatch As Boolean, ByVal envelope As GazopsEnvelope) As DataSet
    Function DrillDownAddressQuery(ByVal sAddressQueryString As String, ByVal picklistcriteria As String, ByVal singleAddressSelect As String, ByVal queryReference As String, ByVal bFuzzy As Boolean, ByVal cacheEngine As CacheEngine, ByVal envelope As GazopsEnvelope) As System.Xml.XmlDocument
    Function PostcodeMatch(ByVal sPostcode As String, ByVal envelope As GazopsEnvelope) As DataSet
    Function PostcodeMatchAsXML(ByVal sPostcode As String, ByVal envelope As GazopsEnvelope) As System.Xml.XmlDocument
    Function StreetMatch(ByVal sStreetDescription As String, ByVal bFuzzy As Boolean, ByVal envelope As GazopsEnvelope) As DataSet
    ''' <summary>
    ''' Only the XML variants of street and place-name matching take lMaxReturnRecords; the DataSet
    ''' forms carry no row cap in their signatures.
    ''' </summary>
    Function StreetMatchAsXML(ByVal sStreetDescription As String, ByVal bFuzzy As Boolean, ByVal envelope As GazopsEnvelope, ByVal lMaxReturnRecords As Integer) As System.Xml.XmlDocument
    Function PlaceNameMatch(ByVal sPlaceDescription As String, ByVal bFuzzy As Boolean, ByVal lPlaceNameSizeMax As Long, ByVal lPlaceNameSizeMin As Long, ByVal envelope As GazopsEnvelope) As DataSet
    Function PlaceNameMatchAsXML(ByVal sPlaceDescription As String, ByVal bFuzzy As Boolean, ByVal lPlaceNameSizeMax As Long, ByVal lPlaceNameSizeMin As Long, ByVal envelope As GazopsEnvelope, ByVal lMaxReturnRecords As Integer) As System.Xml.XmlDocument
    Function DriverCapabilities() As System.Xml.XmlDocument
    ''' <summary>
    ''' recordType tells the implementation which kind of record recordID refers to, using the enum
    ''' below.
    ''' </summary>
    Function FetchRecord(ByVal recordType As eGazopsOperationTypes, ByVal recordID As String, ByVal envelope As GazopsEnvelope) As DataSet
    Function FetchRecordAsXML(ByVal recordType As eGazopsOperationTypes, ByVal recordID As String, ByVal envelope As GazopsEnvelope) As System.Xml.XmlDocument
    Function FetchAddressAlias(ByVal UniqueAddressID As String, ByVal envelope As GazopsEnvelope) As DataSet
    Function FetchAddressAliasAsXML(ByVal UniqueAddressID As String, ByVal envelope As GazopsEnvelope) As System.Xml.XmlDocument
    Function PostcodeGeoCode(ByVal sPostcodeLine As String, ByVal envelope As GazopsEnvelope) As DataSet
    Function PostcodeGeoCodeAsXML(ByVal sPostcodeLine As String, ByVal envelope As GazopsEnvelope) As System.Xml.XmlDocument
    Function AddressGeocodeNI(ByVal sAddress As String, ByVal envelope As GazopsEnvelope, ByVal bFuzzyMatch As Boolean) As DataSet
    Function AddressGeocodeNIAsXML(ByVal sAddress As String, ByVal envelope As GazopsEnvelope, ByVal bFuzzyMatch As Boolean) As System.Xml.XmlDocument
End Interface

''' <summary>
''' Integer-backed, so a member converts unchanged to the Integer recordtype that
''' GazopsService.FetchRecord sends. Renumbering members changes the values that go out.
''' </summary>
Public Enum eGazopsOperationTypes As Integer
    eGazopsPlaceName = 0
    eGazopsStreet = 1
    eGazopsPostcode = 2
    eGazopsAddress = 3
    eGazopsPostcodeGeocode = 4
    eGazopsNonInteractiveAddressGeoCode = 5
End Enum
