/*
 * Serializable summary of a locator, holding its name, description and id, with public setters and
 * a parameterless constructor so XmlSerializer can read and write it in the hub namespace.
 */
using System;
using System.Xml.Serialization;

namespace ZALLETIA.LocatorHub.Client
{
    [XmlType(Namespace = "http://www.zalletia.com/locatorhub")]
    [XmlRoot(Namespace = "http://www.zalletia.com/locatorhub")]
    [Serializable()]
    public class RemoteLocator
    {
        private string _LocatorName;
        private string _LocatorDesc;
        private string _LocatorId;

        /// <summary>
        /// Needed by XmlSerializer; leaves all three strings null until they are set.
        /// </summary>
        public RemoteLocator()
        {
        }


        public RemoteLocator(string inName, string inDesc, string inId)
        {
            _LocatorName = inName;
            _LocatorId = inId;
            _LocatorDesc = inDesc;
        }

        public string LocatorName
        {
            get
            {
                return _LocatorName;
            }
            set
            {
                _LocatorName = value;
            }
        }

        public string LocatorDescription
        {
            get
            {
                return _LocatorDesc;
            }
            set
            {
                _LocatorDesc = value;
            }
        }

        public string LocatorId
        {
            get
            {
                return _LocatorId;
            }
            set
            {
                _LocatorId = value;
            }
        }

        
    }
}
