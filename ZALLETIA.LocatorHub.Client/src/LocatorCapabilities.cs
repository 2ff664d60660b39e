using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ZALLETIA.LocatorHub.Client
{
    /// <summary>
    /// Represenation of the complete capabilities of a Locator.
    /// </summary>
    [Serializable]
    [XmlType(Namespace = "http://www.zalletia.com/locatorhub")]
    [XmlRoot(Namespace = "http://www.zalletia.com/locatorhub")]
    public class LocatorCapabilities
    {
        /// <summary>
        /// XML-serialized in the locatorhub namespace; the property names form the wire contract
        /// with the hub.
        /// </summary>
        CapabilitiesResultCodes _TypeOfResult;
        int _CoordinateSystem;
        List<TargetElementDefinition> _TargetElements;
        /// <summary>
        /// Stays null unless set. The property is private, so XmlSerializer neither writes nor
        /// reads it.
        /// </summary>
        DateTime? _DataLastUpdated;

        /// <summary>
        /// Default construct for a LocatorCapabilities object
        /// </summary>
        public LocatorCapabilities()
        {
            // Starts as an empty list so callers and deserialization can add to it without a null
            // check.
            this._TargetElements = new List<TargetElementDefinition>();
            this._DataLastUpdated = null;
        }

        /// <summary>
        /// Status of the execution of the capabilities function.
        /// </summary>
        /// <value></value>
        public CapabilitiesResultCodes TypeOfResult
        {
            get { return this._TypeOfResult; }
            set { this._TypeOfResult = value; }
        }

        /// <summary>
        /// The projection system the locator has the most capability for (i.e. shape file stored coordinate system)
        /// </summary>
        /// <value></value>
        public int CoordinateSystem
        {
            get { return this._CoordinateSystem; }
            set { this._CoordinateSystem = value; }

        }

        /// <summary>
        /// A list of TargetElements that may be used within the locator
        /// </summary>
        /// <value></value>
        public List<TargetElementDefinition> TargetElements
        {
            get { return this._TargetElements; }
            set { this._TargetElements = value; }
        }

        /// <summary>
        /// The date and time the locator last updated data.  Useful in prioritising locator selection for queries.
        /// </summary>
        /// <value></value>
        DateTime? DataLastUpdated
        {
            // Has no access modifier, so it is private and only this class can use it.
            get { return this._DataLastUpdated; }
            set { this._DataLastUpdated = value; }
        }
    }

    /// <summary>
    /// A representation of a target element that is part of the LocatorCapabilities
    /// </summary>
    [Serializable]
    [XmlType(Namespace = "http://www.zalletia.com/locatorhub")]
    public class TargetElementDefinition
    {
        /// <summary>
        /// The public parameterless constructor and settable properties are what XmlSerializer
        /// needs to rebuild these from hub responses.
        /// </summary>
        string _TargetElementIdentity;
        string _TargetElementName;
        string _TargetElementDescription;

        /// <summary>
        /// Default construct for a TargetElementDefinition object
        /// </summary>
        public TargetElementDefinition()
        {
        }

        /// <summary>
        /// Configuration construct for a TargetElementDefinition object
        /// </summary>
        /// <param name="inTargetElementIdentity">Unique identity of the TargetElement</param>
        /// <param name="inTargetElementName">An friendly human readable title for this TargetElement</param>
        /// <param name="inTargetElementDescription">A friendly human readable description of the TargetElement</param>
        public TargetElementDefinition(string inTargetElementIdentity, string inTargetElementName, string inTargetElementDescription)
        {
            this._TargetElementDescription = inTargetElementDescription;
            this._TargetElementIdentity = inTargetElementIdentity;
            this._TargetElementName = inTargetElementName;
        }

        /// <summary>
        /// Unique identity of the TargetElement.  This value must be set in the framework of the application, and map to a pre-agreed identity.
        /// </summary>
        /// <value></value>
        public string TargetElementIdentity
        {
            get { return this._TargetElementIdentity; }
            set { this._TargetElementIdentity = value; }
        }

        /// <summary>
        /// A friendly human readable title for this TargetElement
        /// </summary>
        /// <value></value>
        public string TargetElementName
        {
            get { return this._TargetElementName; }
            set { this._TargetElementName = value; }
        }

        /// <summary>
        /// A friendly human readable description of the TargetElement
        /// </summary>
        /// <value></value>
        public string TargetElementDescription
        {
            get { return this._TargetElementDescription; }
            set { this._TargetElementDescription = value; }
        }
    }
}
