/*
 * Holds the LocatorSecurity child elements of the list section as a BasicMap keyed by LocatorId.
 * It offers indexers by position and by id, and helpers to add, remove and clear entries. It
 * matches LocatorAuthenticationConfigCollection except for the element type, the element name and
 * the key property.
 */
using System.Configuration;

namespace ZALLETIA.LocatorHub.Client.Configuration
{
    public class LocatorSecurityConfigCollection
        : ConfigurationElementCollection
    {
        #region ConfigurationElementCollection Overrides

        protected override ConfigurationElement CreateNewElement()
        {
            return new LocatorSecurityConfig();
        }

        /// <summary>
        /// LocatorId is the key used by the string indexer, by Remove and by ContainsKey.
        /// </summary>
        protected override object GetElementKey(ConfigurationElement element)
        {
            return ((LocatorSecurityConfig)element).LocatorId;
        }

        public override ConfigurationElementCollectionType CollectionType
        {
            get { return ConfigurationElementCollectionType.BasicMap; }
        }

        protected override string ElementName
        {
            get { return "LocatorSecurity"; }
        }

        protected override bool IsElementName(string elementName)
        {
            return (elementName == "LocatorSecurity");
        }
        #endregion

        #region Child Properties

        public LocatorSecurityConfig this[int index]
        {
            get { return (LocatorSecurityConfig)BaseGet(index); }
            set
            {
                // Removing the old entry first lets the new one take its index instead of shifting
                // it along.
                if (BaseGet(index) != null)
                    BaseRemoveAt(index);
                BaseAdd(index, value);
            }
        }

        public LocatorSecurityConfig this[string ID]
        {
            get { return (LocatorSecurityConfig)BaseGet(ID); }
        }

        /// <summary>
        /// A case-sensitive linear scan of the keys: for example, a stored id of Streets does not
        /// match streets.
        /// </summary>
        public bool ContainsKey(string key)
        {
            bool result = false;

            object[] keys = this.BaseGetAllKeys();
            foreach (object obj in keys)
            {
                if ((string)obj == key)
                {
                    result = true;
                    break;
                }
            }

            return result;
        }

        public void Add(LocatorSecurityConfig locatorSecurityConfig)
        {
            this.BaseAdd(locatorSecurityConfig);
        }
        protected override void BaseAdd(ConfigurationElement element)
        {
            // The false argument keeps the base class from throwing on a LocatorId that is already
            // present.
            BaseAdd(element, false);
        }

        public void Remove(LocatorSecurityConfig locatorSecurityConfig)
        {
            // Removal by LocatorId happens only when the element is found; otherwise nothing
            // changes.
            if (BaseIndexOf(locatorSecurityConfig) >= 0)
                BaseRemove(locatorSecurityConfig.LocatorId);
        }

        public void RemoveAt(int index)
        {
            BaseRemoveAt(index);
        }

        public void Remove(string name)
        {
            BaseRemove(name);
        }

        public void Clear()
        {
            BaseClear();
        }

        #endregion
    }
}
