using System;
using System.Configuration;

namespace ZALLETIA.LocatorHub.Client.Configuration
{
    /// <summary>
    /// Represents the C# configuration file parent element for the LocatorConfig element collection.
    /// </summary>
    public class LocatorListConfigurationSection : ConfigurationSection
    {
        /// <summary>
        /// Constructor for an instance of the class hosting the LocatorConfig element collection.
        /// </summary>
        public LocatorListConfigurationSection()
        {
        }

        /// <summary>
        /// This is the actual collection
        /// </summary>
        [ConfigurationProperty("", IsDefaultCollection = true, IsRequired = true)]
        public LocatorsConfigCollection Locators
        {
            // The empty name combined with IsDefaultCollection allows Locator elements to sit
            // directly under the section element.
            get
            {
                return (LocatorsConfigCollection)base[""];
            }
        }

        /// <summary>
        /// Do they want to have a default so they don't need to specify in code
        /// </summary>
        /// <value></value>
        [ConfigurationProperty("DefaultLocatorId", IsRequired = false)]
        public string DefaultLocatorId
        {
            get
            {
                // Null or empty when the attribute is missing, because it is optional and has no
                // default.
                return (string)base["DefaultLocatorId"];
            }
            set
            {
                base["DefaultLocatorId"] = value;
            }
        }
    }

    /// <remarks>
    /// This class represents a collection of locator configurations
    /// </remarks>
    //from a MSDN example creating source for a simple Configuration Collection based on a simple set of key,value pairs.
    public class LocatorsConfigCollection : ConfigurationElementCollection
    {
        /// <summary>
        /// Default constructor for <see cref="LocatorsConfigCollection"/>.
        /// </summary>
        public LocatorsConfigCollection()
        {

        }

        #region Frameworky stuff

        protected override ConfigurationElement CreateNewElement()
        {
            return new LocatorConfig();
        }

        /// <summary>
        /// LocatorId is the key, so duplicate ids are detected by the configuration system.
        /// </summary>
        protected override Object GetElementKey(ConfigurationElement element)
        {
            return ((LocatorConfig)element).LocatorId;
        }

        public override ConfigurationElementCollectionType CollectionType
        {
            get
            {
                // BasicMap means the collection takes Locator elements with no add/remove/clear
                // directives.
                return ConfigurationElementCollectionType.BasicMap;
            }
        }

        protected override string ElementName
        {
            get
            {
                return "Locator";
            }
        }

        protected override bool IsElementName(string elementName)
        {
            // Only elements named "Locator" count as collection items.
            if (elementName == "Locator")
                return true;
            else
                return false;
        }


        /// <summary>
        /// This is only here because the automatically indexer is access via a string - http://msdn.microsoft.com/en-us/library/system.configuration.configurationelementcollection.baseget.aspx
        /// </summary>
        /// <param name="index"></param>
        /// <returns></returns>
        public LocatorConfig this[int index]
        {
            get
            {
                return (LocatorConfig)BaseGet(index);
            }
            set
            {
                // Replace: removes any element already at that index before inserting, so the
                // count stays the same.
                if (BaseGet(index) != null)
                {
                    BaseRemoveAt(index);
                }
                BaseAdd(index, value);
            }
        }

        /// <summary>
        /// Hides the base string indexer and looks up by LocatorId; returns null when the id is not
        /// present.
        /// </summary>
        public new LocatorConfig this[string ID]
        {
            get
            {
                return (LocatorConfig)BaseGet(ID);
            }
        }
        #endregion

        /// <summary>
        /// Checks whether a locator with the given key is in the collection.
        /// </summary>
        /// <param name="key"></param>
        /// <returns></returns>
        public bool ContainsKey(string key)
        {
            // Linear scan over all keys. The comparison is ordinal and case-sensitive.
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

        /// <summary>
        /// Adds a <see cref="LocatorConfig"/> to the collection.
        /// </summary>
        /// <param name="url"></param>
        public void Add(LocatorConfig url)
        {
            BaseAdd(url);
        }

        protected override void BaseAdd(ConfigurationElement element)
        {
            // false means duplicate keys throw instead of replacing the existing entry.
            BaseAdd(element, false);
        }

        /// <summary>
        /// Removes a <see cref="LocatorConfig"/> from the configuration.
        /// </summary>
        /// <param name="url">The <see cref="LocatorConfig"/> from the configuration.</param>
        public void Remove(LocatorConfig url)
        {
            // Removes only when this element is in the collection, then does the removal by key.
            if (BaseIndexOf(url) >= 0)
                BaseRemove(url.LocatorId);
        }

        /// <summary>
        /// Removes a <see cref="LocatorConfig"/> at the specified index from the configuration.
        /// </summary>
        /// <param name="index">Index of the <see cref="LocatorConfig"/> to remove.</param>
        public void RemoveAt(int index)
        {
            BaseRemoveAt(index);
        }

        /// <summary>
        /// Removes a <see cref="LocatorConfig" /> with the specified LocatorId.
        /// </summary>
        /// <param name="name"><see cref="LocatorConfig.LocatorId"/></param>
        public void Remove(string name)
        {
            BaseRemove(name);
        }

        /// <summary>
        /// Use this to clear the collection.
        /// </summary>
        public void Clear()
        {
            BaseClear();
        }
    }


    /// <summary>
    /// One Locator element. A Type connection uses AssemblyFolder, AssemblyName, TypeName and
    /// PlugInSpecificProperties; a hub connection uses Url, RemoteLocatorId and the authentication
    /// settings.
    /// </summary>
    public class LocatorConfig : ConfigurationElement
    {
        /// <summary>
        /// IsKey makes this the collection key, so it must be unique within the section.
        /// </summary>
        [ConfigurationProperty("LocatorId", IsRequired = true, IsKey=true)]
        public string LocatorId
        {
            get { return (string)this["LocatorId"]; }
            set { this["LocatorId"] = value; }
        }

        [ConfigurationProperty("TypeOfConnection", IsRequired = true)]
        public TypeOfLocatorConnection TypeOfConnection
        {
            get { return (TypeOfLocatorConnection)this["TypeOfConnection"]; }
            set { this["TypeOfConnection"] = value; }
        }

        /// <summary>
        /// Defaults to false in configuration even though Locator defaults to true; configured hub
        /// locators compress only when this is set.
        /// </summary>
        [ConfigurationProperty("UseWireCompression", DefaultValue = false, IsRequired = false)]
        public bool UseWireCompression
        {
            get { return (bool)this["UseWireCompression"]; }
            set { this["UseWireCompression"] = value; }
        }

        [ConfigurationProperty("RemoteLocatorId", IsRequired = false)]
        public string RemoteLocatorId
        {
            get { return (string)this["RemoteLocatorId"]; }
            set { this["RemoteLocatorId"] = value; }
        }

        [ConfigurationProperty("Name", IsRequired = true)]
        public string Name
        {
            get { return (string)this["Name"]; }
            set { this["Name"] = value; }
        }

        [ConfigurationProperty("Description", IsRequired = true)]
        public string Description
        {
            get { return (string)this["Description"]; }
            set { this["Description"] = value; }
        }

        [ConfigurationProperty("Url", IsRequired = false)]
        public string Url
        {
            get { return (string)this["Url"]; }
            set { this["Url"] = value; }
        }

        [ConfigurationProperty("Username", IsRequired = false)]
        public string Username
        {
            get { return (string)this["Username"]; }
            set { this["Username"] = value; }
        }

        [ConfigurationProperty("Password", IsRequired = false)]
        public string Password
        {
            get { return (string)this["Password"]; }
            set { this["Password"] = value; }
        }

        /// <summary>
        /// Optional; when empty, the token URL is derived from Url.
        /// </summary>
        [ConfigurationProperty("TokenUrl", IsRequired = false)]
        public string TokenUrl
        {
            get { return (string)this["TokenUrl"]; }
            set { this["TokenUrl"] = value; }
        }

        [ConfigurationProperty("TypeOfAuthentication", IsRequired = false)]
        public AuthenticationMode TypeOfAuthentication
        {
            get { return (AuthenticationMode)this["TypeOfAuthentication"]; }
            set { this["TypeOfAuthentication"] = value; }
        }

        [ConfigurationProperty("AssemblyName", IsRequired = false)]
        public string AssemblyName
        {
            get { return (string)this["AssemblyName"]; }
            set { this["AssemblyName"] = value; }
        }

        [ConfigurationProperty("TypeName", IsRequired = false)]
        public string TypeName
        {
            get { return (string)this["TypeName"]; }
            set { this["TypeName"] = value; }
        }

        [ConfigurationProperty("AssemblyFolder", IsRequired = false)]
        public string AssemblyFolder
        {
            get { return (string)this["AssemblyFolder"]; }
            set { this["AssemblyFolder"] = value; }
        }

        [ConfigurationProperty("PlugInSpecificProperties", IsRequired = false)]
        public PlugInSpecificConfig PlugInSpecificProperties
        {
            get { return (PlugInSpecificConfig)this["PlugInSpecificProperties"]; }
            set { this["PlugInSpecificProperties"] = value; }
        }

        [ConfigurationProperty("PreferredLocatorTarget", IsRequired = false)]
        public string PreferredLocatorTarget
        {
            get { return (string)this["PreferredLocatorTarget"]; }
            set { this["PreferredLocatorTarget"] = value; }
        }
    };
}
