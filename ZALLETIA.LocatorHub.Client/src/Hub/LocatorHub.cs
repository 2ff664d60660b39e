using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Web.Services;
using System.Web.Services.Protocols;
using System.Xml.Serialization;

namespace ZALLETIA.LocatorHub.Client.Hub {
    /// <summary>
    /// Client proxy for the hub's LocatorHub web service; its Url starts from the application
    /// setting and callers replace it.
    /// </summary>
    [GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")]
    [DebuggerStepThroughAttribute()]
    [DesignerCategoryAttribute("code")]
    [WebServiceBindingAttribute(Name="LocatorHubSoap", Namespace="http://www.zalletia.com/locatorhub")]
    internal partial class LocatorHub : SoapHttpClientProtocol {

        /// <remarks/>
        public LocatorHub() {
            this.Url = global::ZALLETIA.LocatorHub.Client.Properties.Settings.Default.ZALLETIA_Locator_Client_Hub_LocatorHub;
        }

        /// <remarks/>
        [SoapDocumentMethodAttribute("http://www.zalletia.com/locatorhub/ListLocators", RequestNamespace="http://www.zalletia.com/locatorhub", ResponseNamespace="http://www.zalletia.com/locatorhub", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        public global::ZALLETIA.LocatorHub.Client.RemoteLocator[] ListLocators() {
            object[] results = this.Invoke("ListLocators", new object[0]);
            return ((global::ZALLETIA.LocatorHub.Client.RemoteLocator[])(results[0]));
        }

        /// <remarks/>
        [SoapDocumentMethodAttribute("http://www.zalletia.com/locatorhub/Match", RequestNamespace="http://www.zalletia.com/locatorhub", ResponseNamespace="http://www.zalletia.com/locatorhub", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        public global::ZALLETIA.LocatorHub.Client.MatchResult Match(string inLocatorId, string inMatchTerm, string inQuery, bool inUseFuzzySearch, string inPickedItem, int inReturnCoordinateSystem, string inCacheID) {
            object[] results = this.Invoke("Match", new object[] {
                        inLocatorId, inMatchTerm, inQuery, inUseFuzzySearch, inPickedItem, inReturnCoordinateSystem, inCacheID});
            return ((global::ZALLETIA.LocatorHub.Client.MatchResult)(results[0]));
        }

        /// <remarks/>
        [SoapDocumentMethodAttribute("http://www.zalletia.com/locatorhub/Match_Binary", RequestNamespace="http://www.zalletia.com/locatorhub", ResponseNamespace="http://www.zalletia.com/locatorhub", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        [return: XmlElementAttribute(DataType="base64Binary")]
        public byte[] Match_Binary(string inLocatorId, string inMatchTerm, string inQuery, bool inUseFuzzySearch, string inPickedItem, int inReturnCoordinateSystem, string inCacheID) {
            object[] results = this.Invoke("Match_Binary", new object[] {
                        inLocatorId, inMatchTerm, inQuery, inUseFuzzySearch, inPickedItem, inReturnCoordinateSystem, inCacheID});
            return ((byte[])(results[0]));
        }

        /// <remarks/>
        [SoapDocumentMethodAttribute("http://www.zalletia.com/locatorhub/Geocode", RequestNamespace="http://www.zalletia.com/locatorhub", ResponseNamespace="http://www.zalletia.com/locatorhub", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        public global::ZALLETIA.LocatorHub.Client.GeocodeResult Geocode(string inLocatorId, string inMatchTerm, string inQuery, bool inUseFuzzySearch, int inReturnCoordinateSystem) {
            object[] results = this.Invoke("Geocode", new object[] {
                        inLocatorId, inMatchTerm, inQuery, inUseFuzzySearch, inReturnCoordinateSystem});
            return ((global::ZALLETIA.LocatorHub.Client.GeocodeResult)(results[0]));
        }

        /// <remarks/>
        [SoapDocumentMethodAttribute("http://www.zalletia.com/locatorhub/Geocode_Binary", RequestNamespace="http://www.zalletia.com/locatorhub", ResponseNamespace="http://www.zalletia.com/locatorhub", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        [return: XmlElementAttribute(DataType="base64Binary")]
        public byte[] Geocode_Binary(string inLocatorId, string inMatchTerm, string inQuery, bool inUseFuzzySearch, int inReturnCoordinateSystem) {
            object[] results = this.Invoke("Geocode_Binary", new object[] {
                        inLocatorId, inMatchTerm, inQuery, inUseFuzzySearch, inReturnCoordinateSystem});
            return ((byte[])(results[0]));
        }

        /// <remarks/>
        [SoapDocumentMethodAttribute("http://www.zalletia.com/locatorhub/Rectify", RequestNamespace="http://www.zalletia.com/locatorhub", ResponseNamespace="http://www.zalletia.com/locatorhub", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        public global::ZALLETIA.LocatorHub.Client.RectifyResult Rectify(string inLocatorId, string inMatchTerm, string inQuery, bool inUseFuzzySearch, int inReturnCoordinateSystem) {
            object[] results = this.Invoke("Rectify", new object[] {
                        inLocatorId, inMatchTerm, inQuery, inUseFuzzySearch, inReturnCoordinateSystem});
            return ((global::ZALLETIA.LocatorHub.Client.RectifyResult)(results[0]));
        }

        /// <remarks/>
        [SoapDocumentMethodAttribute("http://www.zalletia.com/locatorhub/Rectify_Binary", RequestNamespace="http://www.zalletia.com/locatorhub", ResponseNamespace="http://www.zalletia.com/locatorhub", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        [return: XmlElementAttribute(DataType="base64Binary")]
        public byte[] Rectify_Binary(string inLocatorId, string inMatchTerm, string inQuery, bool inUseFuzzySearch, int inReturnCoordinateSystem) {
            object[] results = this.Invoke("Rectify_Binary", new object[] {
                        inLocatorId, inMatchTerm, inQuery, inUseFuzzySearch, inReturnCoordinateSystem});
            return ((byte[])(results[0]));
        }

        /// <remarks/>
        [SoapDocumentMethodAttribute("http://www.zalletia.com/locatorhub/ReverseGeocode", RequestNamespace="http://www.zalletia.com/locatorhub", ResponseNamespace="http://www.zalletia.com/locatorhub", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        public global::ZALLETIA.LocatorHub.Client.ReverseGeocodeResult ReverseGeocode(string locatorId, string matchTerm, global::ZALLETIA.LocatorHub.Client.Point point, int inputCoordinateSystem, double maximumSearchRadius, global::ZALLETIA.LocatorHub.Client.DistanceUnits distanceUnits, int maximumCount, int returnCoordinateSystem) {
            object[] results = this.Invoke("ReverseGeocode", new object[] {
                        locatorId, matchTerm, point, inputCoordinateSystem, maximumSearchRadius, distanceUnits, maximumCount, returnCoordinateSystem});
            return ((global::ZALLETIA.LocatorHub.Client.ReverseGeocodeResult)(results[0]));
        }

        /// <remarks/>
        [SoapDocumentMethodAttribute("http://www.zalletia.com/locatorhub/ReverseGeocode_Binary", RequestNamespace="http://www.zalletia.com/locatorhub", ResponseNamespace="http://www.zalletia.com/locatorhub", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        [return: XmlElementAttribute(DataType="base64Binary")]
        public byte[] ReverseGeocode_Binary(string locatorId, string matchTerm, global::ZALLETIA.LocatorHub.Client.Point point, int inputCoordinateSystem, double maximumSearchRadius, global::ZALLETIA.LocatorHub.Client.DistanceUnits distanceUnits, int maximumCount, int returnCoordinateSystem) {
            object[] results = this.Invoke("ReverseGeocode_Binary", new object[] {
                        locatorId, matchTerm, point, inputCoordinateSystem, maximumSearchRadius, distanceUnits, maximumCount, returnCoordinateSystem});
            return ((byte[])(results[0]));
        }

        /// <remarks/>
        [SoapDocumentMethodAttribute("http://www.zalletia.com/locatorhub/FetchRecord", RequestNamespace="http://www.zalletia.com/locatorhub", ResponseNamespace="http://www.zalletia.com/locatorhub", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        public global::ZALLETIA.LocatorHub.Client.FetchRecordResult FetchRecord(string inLocatorId, string inMatchTerm, string inRecordId, global::ZALLETIA.LocatorHub.Client.RecordIdentifierType inRecordIdType, int inReturnCoordinateSystem) {
            object[] results = this.Invoke("FetchRecord", new object[] {
                        inLocatorId, inMatchTerm, inRecordId, inRecordIdType, inReturnCoordinateSystem});
            return ((global::ZALLETIA.LocatorHub.Client.FetchRecordResult)(results[0]));
        }

        /// <remarks/>
        [SoapDocumentMethodAttribute("http://www.zalletia.com/locatorhub/FetchRecord_Binary", RequestNamespace="http://www.zalletia.com/locatorhub", ResponseNamespace="http://www.zalletia.com/locatorhub", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        [return: XmlElementAttribute(DataType="base64Binary")]
        public byte[] FetchRecord_Binary(string inLocatorId, string inMatchTerm, string inRecordId, global::ZALLETIA.LocatorHub.Client.RecordIdentifierType inRecordIdType, int inReturnCoordinateSystem) {
            object[] results = this.Invoke("FetchRecord_Binary", new object[] {
                        inLocatorId, inMatchTerm, inRecordId, inRecordIdType, inReturnCoordinateSystem});
            return ((byte[])(results[0]));
        }

        /// <remarks/>
        [SoapDocumentMethodAttribute("http://www.zalletia.com/locatorhub/Capabilities", RequestNamespace="http://www.zalletia.com/locatorhub", ResponseNamespace="http://www.zalletia.com/locatorhub", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=SoapParameterStyle.Wrapped)]
        public global::ZALLETIA.LocatorHub.Client.LocatorCapabilities Capabilities(string inLocatorId) {
            object[] results = this.Invoke("Capabilities", new object[] {
                        inLocatorId});
            return ((global::ZALLETIA.LocatorHub.Client.LocatorCapabilities)(results[0]));
        }
    }
}
