' Client proxy for the gazetteer web service: each operation is a synchronous method plus a
' Begin/End pair, all going through SoapHttpClientProtocol. That base class serializes the
' argument array into a wrapped, literal SOAP body and hands back the reply as an object array
' whose first element is the string result. Three parameterless calls return service-level strings
' for subscription information, the gazetteer list and the login service URL. Every other call
' takes a gazetteer id and a security token, and the lookups also take the envelope as a string.
' Replies stay plain text; nothing in this class parses them into the DataSet or XmlDocument
' shapes AddressMatchEngine uses. The class declares no fields, so ids and tokens must be supplied
' on every call.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace gazopsweb
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="GazopsServiceSoap", [Namespace]:="http://www.zalletia.com/gazops")>  _
    Public Class GazopsService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Public Sub New()
            MyBase.New
            ' Each method posts to whatever Url holds at call time, so callers can repoint the
            ' proxy at a deployed service after construction.
            Me.Url = "http://localhost/gazopsservice/gazopsweb.asmx"
        End Sub
        
        ''' <summary>
        ''' The first argument becomes the SOAPAction header. Wrapped places the parameters inside
        ''' an element named after the method in the request namespace, and Literal sends them as
        ''' plain XML without SOAP encoding. The same settings repeat on every synchronous method
        ''' below, and a namespace that no longer matches the server's contract breaks the call.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.zalletia.com/gazops/SubscriptionInformationURL", RequestNamespace:="http://www.zalletia.com/gazops", ResponseNamespace:="http://www.zalletia.com/gazops", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SubscriptionInformationURL() As String
            ' New Object(-1) {} is an empty array because an upper bound of -1 gives zero
            ' elements, so the request body carries no parameters; Invoke still returns an array
            ' whose element 0 is the reply.
            Dim results() As Object = Me.Invoke("SubscriptionInformationURL", New Object(-1) {})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginSubscriptionInformationURL(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Begin methods carry no SOAP attribute of their own. BeginInvoke finds the attributed
            ' synchronous method by this name string, so the string must match that method's name
            ' exactly.
            Return Me.BeginInvoke("SubscriptionInformationURL", New Object(-1) {}, callback, asyncState)
        End Function
        
        Public Function EndSubscriptionInformationURL(ByVal asyncResult As System.IAsyncResult) As String
            ' EndInvoke blocks until the call completes and raises any SOAP fault or transport
            ' failure from it at this point.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.zalletia.com/gazops/ListGazetteers", RequestNamespace:="http://www.zalletia.com/gazops", ResponseNamespace:="http://www.zalletia.com/gazops", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ListGazetteers() As String
            Dim results() As Object = Me.Invoke("ListGazetteers", New Object(-1) {})
            ' A missing or nil reply element gives Nothing here, and CType passes Nothing through
            ' as a null string.
            Return CType(results(0),String)
        End Function
        
        Public Function BeginListGazetteers(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ListGazetteers", New Object(-1) {}, callback, asyncState)
        End Function
        
        Public Function EndListGazetteers(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Needs neither a token nor a gazetteer id, so it can be called before any login has taken
        ''' place.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.zalletia.com/gazops/LoginServiceURL", RequestNamespace:="http://www.zalletia.com/gazops", ResponseNamespace:="http://www.zalletia.com/gazops", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function LoginServiceURL() As String
            Dim results() As Object = Me.Invoke("LoginServiceURL", New Object(-1) {})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginLoginServiceURL(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("LoginServiceURL", New Object(-1) {}, callback, asyncState)
        End Function
        
        Public Function EndLoginServiceURL(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Returns the capability description as raw text, whereas
        ''' AddressMatchEngine.DriverCapabilities yields an XmlDocument; a caller bridging the two
        ''' must load this string into a document.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.zalletia.com/gazops/DriverCapabilities", RequestNamespace:="http://www.zalletia.com/gazops", ResponseNamespace:="http://www.zalletia.com/gazops", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DriverCapabilities(ByVal gazID As String, ByVal securityToken As String) As String
            ' Arguments are matched to parameters by position. If gazID and securityToken were
            ' swapped here, each value would be sent under the other's element name.
            Dim results() As Object = Me.Invoke("DriverCapabilities", New Object() {gazID, securityToken})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginDriverCapabilities(ByVal gazID As String, ByVal securityToken As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("DriverCapabilities", New Object() {gazID, securityToken}, callback, asyncState)
        End Function
        
        Public Function EndDriverCapabilities(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Unlike the AddressMatchEngine method of the same name, no CacheEngine is passed and the
        ''' envelope travels as a string. picklistcriteria, singleAddressSelect and queryReference
        ''' go out as given for the service to interpret.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.zalletia.com/gazops/DrillDownAddressQuery", RequestNamespace:="http://www.zalletia.com/gazops", ResponseNamespace:="http://www.zalletia.com/gazops", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DrillDownAddressQuery(ByVal sAddressQueryString As String, ByVal picklistcriteria As String, ByVal singleAddressSelect As String, ByVal queryReference As String, ByVal bFuzzy As Boolean, ByVal gazID As String, ByVal envelope As String, ByVal securityToken As String) As String
            ' Eight values in signature order; bFuzzy is serialized as an XML boolean.
            Dim results() As Object = Me.Invoke("DrillDownAddressQuery", New Object() {sAddressQueryString, picklistcriteria, singleAddressSelect, queryReference, bFuzzy, gazID, envelope, securityToken})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginDrillDownAddressQuery(ByVal sAddressQueryString As String, ByVal picklistcriteria As String, ByVal singleAddressSelect As String, ByVal queryReference As String, ByVal bFuzzy As Boolean, ByVal gazID As String, ByVal envelope As String, ByVal securityToken As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Takes the same eight arguments as the synchronous call, then a callback that runs
            ' when the reply arrives and an asyncState object returned through
            ' IAsyncResult.AsyncState.
            Return Me.BeginInvoke("DrillDownAddressQuery", New Object() {sAddressQueryString, picklistcriteria, singleAddressSelect, queryReference, bFuzzy, gazID, envelope, securityToken}, callback, asyncState)
        End Function
        
        Public Function EndDrillDownAddressQuery(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Returns one string where AddressMatchEngine offers both DataSet and XmlDocument forms.
        ''' The parameter is spelled gazid here but gazID elsewhere, and under Wrapped style the
        ''' element name on the wire comes from the parameter name.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.zalletia.com/gazops/PostcodeMatch", RequestNamespace:="http://www.zalletia.com/gazops", ResponseNamespace:="http://www.zalletia.com/gazops", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PostcodeMatch(ByVal sPostcode As String, ByVal gazid As String, ByVal envelope As String, ByVal securityToken As String) As String
            Dim results() As Object = Me.Invoke("PostcodeMatch", New Object() {sPostcode, gazid, envelope, securityToken})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginPostcodeMatch(ByVal sPostcode As String, ByVal gazid As String, ByVal envelope As String, ByVal securityToken As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The callback may run on a different thread from the caller. It should call
            ' EndPostcodeMatch with the IAsyncResult it receives to collect the string or the
            ' error.
            Return Me.BeginInvoke("PostcodeMatch", New Object() {sPostcode, gazid, envelope, securityToken}, callback, asyncState)
        End Function
        
        Public Function EndPostcodeMatch(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' The size bounds are Long and serialize as 64-bit XML integers, while lMaxReturnRecords
        ''' is a 32-bit Integer. All three go out unchecked, so whether min is below max and whether
        ''' the cap is positive are for the service to judge.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.zalletia.com/gazops/PlaceNameMatch", RequestNamespace:="http://www.zalletia.com/gazops", ResponseNamespace:="http://www.zalletia.com/gazops", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PlaceNameMatch(ByVal sPlaceNameDescription As String, ByVal bFuzzy As Boolean, ByVal lPlaceNameSizeMax As Long, ByVal lPlaceNameSizeMin As Long, ByVal gazid As String, ByVal envelope As String, ByVal lMaxReturnRecords As Integer, ByVal securityToken As String) As String
            ' securityToken comes last here, as it does in every call in this class.
            Dim results() As Object = Me.Invoke("PlaceNameMatch", New Object() {sPlaceNameDescription, bFuzzy, lPlaceNameSizeMax, lPlaceNameSizeMin, gazid, envelope, lMaxReturnRecords, securityToken})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginPlaceNameMatch(ByVal sPlaceNameDescription As String, ByVal bFuzzy As Boolean, ByVal lPlaceNameSizeMax As Long, ByVal lPlaceNameSizeMin As Long, ByVal gazid As String, ByVal envelope As String, ByVal lMaxReturnRecords As Integer, ByVal securityToken As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("PlaceNameMatch", New Object() {sPlaceNameDescription, bFuzzy, lPlaceNameSizeMax, lPlaceNameSizeMin, gazid, envelope, lMaxReturnRecords, securityToken}, callback, asyncState)
        End Function
        
        Public Function EndPlaceNameMatch(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Carries lMaxReturnRecords like the engine's StreetMatchAsXML but returns text rather
        ''' than a parsed document.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.zalletia.com/gazops/StreetMatch", RequestNamespace:="http://www.zalletia.com/gazops", ResponseNamespace:="http://www.zalletia.com/gazops", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function StreetMatch(ByVal sStreetDescription As String, ByVal bFuzzy As Boolean, ByVal gazid As String, ByVal envelope As String, ByVal lMaxReturnRecords As Integer, ByVal securityToken As String) As String
            Dim results() As Object = Me.Invoke("StreetMatch", New Object() {sStreetDescription, bFuzzy, gazid, envelope, lMaxReturnRecords, securityToken})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginStreetMatch(ByVal sStreetDescription As String, ByVal bFuzzy As Boolean, ByVal gazid As String, ByVal envelope As String, ByVal lMaxReturnRecords As Integer, ByVal securityToken As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("StreetMatch", New Object() {sStreetDescription, bFuzzy, gazid, envelope, lMaxReturnRecords, securityToken}, callback, asyncState)
        End Function
        
        Public Function EndStreetMatch(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' The action and method name use the spelling PostcodeGeocode and must keep it to match
        ''' the server, even though the engine interface spells its method PostcodeGeoCode.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.zalletia.com/gazops/PostcodeGeocode", RequestNamespace:="http://www.zalletia.com/gazops", ResponseNamespace:="http://www.zalletia.com/gazops", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PostcodeGeocode(ByVal sPostcode As String, ByVal gazid As String, ByVal envelope As String, ByVal securityToken As String) As String
            Dim results() As Object = Me.Invoke("PostcodeGeocode", New Object() {sPostcode, gazid, envelope, securityToken})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginPostcodeGeocode(ByVal sPostcode As String, ByVal gazid As String, ByVal envelope As String, ByVal securityToken As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("PostcodeGeocode", New Object() {sPostcode, gazid, envelope, securityToken}, callback, asyncState)
        End Function
        
        Public Function EndPostcodeGeocode(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' bFuzzyMatch sits between gazid and envelope here, in a different order from the engine
        ''' interface's AddressGeocodeNI. The argument array must follow this signature, not that
        ''' one.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.zalletia.com/gazops/AddressGeocodeNI", RequestNamespace:="http://www.zalletia.com/gazops", ResponseNamespace:="http://www.zalletia.com/gazops", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AddressGeocodeNI(ByVal sAddress As String, ByVal gazid As String, ByVal bFuzzyMatch As Boolean, ByVal envelope As String, ByVal securityToken As String) As String
            Dim results() As Object = Me.Invoke("AddressGeocodeNI", New Object() {sAddress, gazid, bFuzzyMatch, envelope, securityToken})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginAddressGeocodeNI(ByVal sAddress As String, ByVal gazid As String, ByVal bFuzzyMatch As Boolean, ByVal envelope As String, ByVal securityToken As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("AddressGeocodeNI", New Object() {sAddress, gazid, bFuzzyMatch, envelope, securityToken}, callback, asyncState)
        End Function
        
        Public Function EndAddressGeocodeNI(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' recordtype is a plain Integer. An eGazopsOperationTypes value such as eGazopsStreet
        ''' passes as 1 after CInt, because the enum's base type is Integer.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.zalletia.com/gazops/FetchRecord", RequestNamespace:="http://www.zalletia.com/gazops", ResponseNamespace:="http://www.zalletia.com/gazops", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function FetchRecord(ByVal recordtype As Integer, ByVal recordid As String, ByVal gazid As String, ByVal envelope As String, ByVal securityToken As String) As String
            Dim results() As Object = Me.Invoke("FetchRecord", New Object() {recordtype, recordid, gazid, envelope, securityToken})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginFetchRecord(ByVal recordtype As Integer, ByVal recordid As String, ByVal gazid As String, ByVal envelope As String, ByVal securityToken As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("FetchRecord", New Object() {recordtype, recordid, gazid, envelope, securityToken}, callback, asyncState)
        End Function
        
        Public Function EndFetchRecord(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' recordid carries the address identifier that the engine interface calls UniqueAddressID.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.zalletia.com/gazops/FetchAddressAlias", RequestNamespace:="http://www.zalletia.com/gazops", ResponseNamespace:="http://www.zalletia.com/gazops", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function FetchAddressAlias(ByVal recordid As String, ByVal gazid As String, ByVal envelope As String, ByVal securityToken As String) As String
            Dim results() As Object = Me.Invoke("FetchAddressAlias", New Object() {recordid, gazid, envelope, securityToken})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginFetchAddressAlias(ByVal recordid As String, ByVal gazid As String, ByVal envelope As String, ByVal securityToken As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("FetchAddressAlias", New Object() {recordid, gazid, envelope, securityToken}, callback, asyncState)
        End Function
        
        Public Function EndFetchAddressAlias(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Only this method names its token parameter SecurityToken with a capital S. XML element
        ''' names are case-sensitive, so the server's contract must use the same casing.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.zalletia.com/gazops/GetServiceRestriction", RequestNamespace:="http://www.zalletia.com/gazops", ResponseNamespace:="http://www.zalletia.com/gazops", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetServiceRestriction(ByVal gazID As String, ByVal SecurityToken As String) As String
            Dim results() As Object = Me.Invoke("GetServiceRestriction", New Object() {gazID, SecurityToken})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginGetServiceRestriction(ByVal gazID As String, ByVal SecurityToken As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetServiceRestriction", New Object() {gazID, SecurityToken}, callback, asyncState)
        End Function
        
        Public Function EndGetServiceRestriction(ByVal asyncResult As System.IAsyncResult) As String
            ' Must receive the IAsyncResult returned by BeginGetServiceRestriction; results(0) is
            ' then the string reply.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
    End Class
    
End Namespace
