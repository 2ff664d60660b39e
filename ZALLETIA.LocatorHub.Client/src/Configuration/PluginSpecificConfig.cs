/*
 * Defines a configuration element whose body is a flat list of Property elements, each with
 * required Name and Value attributes. PlugInSpecificConfig exposes that list as its default
 * collection, so the Property elements sit directly inside its own element.
 * PlugInPropertyConfigCollection keys each entry by Name and offers access by position and by
 * name, plus adding, removal and clearing.
 */
using System;
using System.Configuration;
using ZALLETIA.LocatorHub.Client;

namespace ZALLETIA.LocatorHub.Client.Configuration
{
    public class PlugInSpecificConfig : ConfigurationElement
    {
        /// <summary>
        /// The empty name together with IsDefaultCollection makes the collection's items the
        /// element's direct children, with no wrapping element around them.
        /// </summary>
        [ConfigurationProperty("", IsDefaultCollection = true, IsRequired = true)]
        public PlugInPropertyConfigCollection LocatorProperties
        {
            get
            {
                return (PlugInPropertyConfigCollection)base[""];
            }
        }
    }

    public class PlugInPropertyConfigCollection : ConfigurationElementCollection
    {
        protected override ConfigurationElement CreateNewElement()
        {
            return new PlugInPropertyConfig();
        }

        protected override object GetElementKey(ConfigurationElement element)
        {
            return ((PlugInPropertyConfig)element).Name;
        }

        /// <summary>
        /// BasicMap, together with ElementName and IsElementName, means only elements named
        /// Property are read as items; add, remove and clear directives are not used.
        /// </summary>
        public override ConfigurationElementCollectionType CollectionType
        {
            get
            {
                return ConfigurationElementCollectionType.BasicMap;
            }
        }

        protected override string ElementName
        {
            get
            {
                return "Property";
            }
        }

        protected override bool IsElementName(string elementName)
        {
            if (elementName == "Property")
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Setting replaces the item at that index: the old item is removed first, then the new one
        /// is inserted at the same position.
        /// </summary>
        public PlugInPropertyConfig this[int index]
        {
            get
            {
                return (PlugInPropertyConfig)BaseGet(index);
            }
            set
            {
                if (BaseGet(index) != null)
                    BaseRemoveAt(index);
                BaseAdd(index, value);
            }
        }

        /// <summary>
        /// new hides the string indexer inherited from ConfigurationElement, so here a string
        /// selects an item by its Name key rather than a configuration property.
        /// </summary>
        public new PlugInPropertyConfig this[string propName]
        {
            get
            {
                return (PlugInPropertyConfig)BaseGet(propName);
            }
        }

        /// <summary>
        /// Scans every item key in order and compares each with == on strings, so the match is
        /// ordinal and case-sensitive.
        /// </summary>
        public bool ContainsKey(string key)
        {
            Boolean found = false;
            foreach (string str in this.BaseGetAllKeys())
            {
                if (str == key)
                {
                    found = true;
                    break;
                }
            }
            return found;
        }

        public void Add(PlugInPropertyConfig url)
        {
            BaseAdd(url);
        }

        /// <summary>
        /// Passes false for throwIfExists, so this call does not throw when an entry with the same
        /// Name is already present.
        /// </summary>
        protected override void BaseAdd(ConfigurationElement element)
        {
            BaseAdd(element, false);
        }

        /// <summary>
        /// An item is removed only if it is found in the collection, and the removal is done by its
        /// Name key.
        /// </summary>
        public void Remove(PlugInPropertyConfig url)
        {
            if (BaseIndexOf(url) >= 0)
                Remove(url.Name);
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

    }

    /// <summary>
    /// A single Property element; both attributes are required, so reading a Property without Name
    /// or Value fails.
    /// </summary>
    public class PlugInPropertyConfig : ConfigurationElement
    {
        [ConfigurationProperty("Name", IsRequired = true)]
        public string Name
        {
            get
            {
                return (string)this["Name"];
            }
            set
            {
                base["Name"] = value;
            }
        }

        [ConfigurationProperty("Value", IsRequired = true)]
        public string Value
        {
            get
            {
                return (string)this["Value"];
            }
            set
            {
                base["Value"] = value;
            }
        }

    }
}
