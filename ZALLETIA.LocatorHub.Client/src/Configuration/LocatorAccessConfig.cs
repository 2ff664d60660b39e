/*
 * Defines the configuration elements for a list of named access entries. LocatorAccessConfig reads
 * a required Name and TypeOfAccess from attributes, and LocatorAuthenticationConfigCollection
 * parses child Access elements into such entries, keyed by Name. As a BasicMap, the collection
 * takes plain Access elements with no add, remove or clear tags.
 */
using System.Configuration;

namespace ZALLETIA.LocatorHub.Client.Configuration
{
	public class LocatorAccessConfig
		: ConfigurationElement
	{
		#region Configurable Properties
		[ConfigurationProperty("Name", IsRequired = true)]
		public string Name
		{
			get { return (string)this["Name"]; }
			set { this["Name"] = value; }
		}

		[ConfigurationProperty("TypeOfAccess", IsRequired = true)]
		public TypeOfLocatorAccess TypeOfAccess
		{
			get { return (TypeOfLocatorAccess)this["TypeOfAccess"]; }
			set { this["TypeOfAccess"] = value; }
		}        
		#endregion
	}

	public class LocatorAuthenticationConfigCollection
		: ConfigurationElementCollection
	{
		#region ConfigurationElementCollection Overrides

		protected override ConfigurationElement CreateNewElement()
		{
			return new LocatorAccessConfig();
		}

		protected override object GetElementKey(ConfigurationElement element)
		{
			return ((LocatorAccessConfig)element).Name;
		}

		public override ConfigurationElementCollectionType CollectionType
		{
			get { return ConfigurationElementCollectionType.BasicMap; }
		}

		protected override string ElementName
		{
			get { return "Access"; }
		}

		protected override bool IsElementName(string elementName)
		{
			return (elementName == "Access");
		}
		#endregion

		#region Child Properties

		public LocatorAccessConfig this[int index]
		{
			get { return (LocatorAccessConfig)BaseGet(index); }
			// Any entry at the index is removed first, so the new value takes that position
			// instead of pushing the old one along.
			set
			{
				if (BaseGet(index) != null)
					BaseRemoveAt(index);
				BaseAdd(index, value);
			}
		}

		public LocatorAccessConfig this[string ID]
		{
			get { return (LocatorAccessConfig)BaseGet(ID); }
		}

		/// <summary>
		/// A linear scan of all keys using string equality, so the match is case-sensitive.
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
               
		public void Add(LocatorAccessConfig locatorAccessConfig)
		{
			this.BaseAdd(locatorAccessConfig);
		}
		/// <summary>
		/// Passes false for throwIfExists, so the base class does not throw when the key is already
		/// present.
		/// </summary>
		protected override void BaseAdd(ConfigurationElement element)
		{
			BaseAdd(element, false);
		}

		public void Remove(LocatorAccessConfig locatorAccessConfig)
		{
			// Does nothing when the element is not found in the collection.
			if (BaseIndexOf(locatorAccessConfig) >= 0)
				BaseRemove(locatorAccessConfig.Name);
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
