/*
 * Maps a plug-in's settings class to a flat list of name/value pairs and back again. Only public
 * properties marked with PlugInPropertyAttribute take part. Each one is keyed by the attribute's
 * Name, or by the property's own name when that is empty. Values become strings through an
 * optional TypeConverter, or else through ToString, and are read back with that converter or with
 * Convert.ChangeType. The same mapping runs against a PlugInSpecificConfig (the constructor,
 * ConvertToConfigSection, UpdateConfigSection) and against XML (ReadXml, WriteXml).
 * ICustomTypeDescriptor lets a property grid show the properties sorted by PropertyOrderAttribute,
 * wrapped so that plug-in editors and converters are found.
 */
using System;
using System.Xml.Serialization;
using System.Xml;
using System.Xml.Schema;
using System.ComponentModel;
using System.Collections.Generic;
using System.Reflection;


namespace ZALLETIA.LocatorHub.Client.Configuration
{
    /// <summary>
    /// Provides an attribute that associates a serialized name 
    /// with a property for use by a <see cref="PlugInProperties"/>
    /// derived class.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property, AllowMultiple = false)]
    public class PlugInPropertyAttribute : Attribute
    {
        /// <summary>
        /// Key used for the property's stored entry; empty or null makes every reader and writer
        /// here fall back to the property's own name.
        /// </summary>
        private string _Name;
        /// <summary>
        /// Optional TypeConverter type; when set, a fresh instance converts the value with
        /// ConvertToString and ConvertFromString in place of ToString and Convert.ChangeType.
        /// </summary>
        private System.Type _TypeConverterType;

        public PlugInPropertyAttribute(string inName)
        {
            _Name = inName;
        }

        public PlugInPropertyAttribute(string inName, Type inSerializationTypeConverter)
        {
            _Name = inName;
            _TypeConverterType = inSerializationTypeConverter;
        }

        /// <summary>
        /// Marks a property for storage under its own property name.
        /// </summary>
        public PlugInPropertyAttribute()
        {
            _Name = "";
        }

        public string Name
        {
            get
            {
                return _Name;
            }
        }

        public Type SerializationTypeConverter
        {
            get
            {
                return _TypeConverterType;
            }
        }
    }

    /// <summary>
    /// Provides a baseclass for plug in settings to take advantage of 
    /// when reading and writing plug-in specific properties out to a 
    /// calling localizer application's configuration file.
    /// </summary>
    public class PlugInProperties : IXmlSerializable, IDisposable, ICustomTypeDescriptor
    {
        /// <summary>
        /// Only records that Dispose has run; the class holds nothing else to release.
        /// </summary>
        bool disposed = false;

        public PlugInProperties()
        { }

        /// <summary>
        /// Runs only if Dispose was never called, because Dispose suppresses finalization.
        /// </summary>
        ~PlugInProperties()
        {
            Dispose(false);
        }

        /// <summary>
        /// Builds a name-to-property map, then applies each stored entry whose name is in the map;
        /// entries with no matching property are skipped, and properties with no entry keep their
        /// prior values. A derived constructor body runs after this one, so it can overwrite what
        /// was loaded here.
        /// </summary>
        public PlugInProperties(PlugInSpecificConfig inConfig)
        {
            Dictionary<string, System.Reflection.PropertyInfo> dictPropInfo = new Dictionary<string, System.Reflection.PropertyInfo>();
            Dictionary<string, PlugInPropertyAttribute> dictMyPropAttr = new Dictionary<string, PlugInPropertyAttribute>();

            //Find all my properties
            System.Type myType = this.GetType();
            // Public instance properties, inherited ones included, so attributed properties
            // declared on intermediate base classes are picked up too.
            System.Reflection.PropertyInfo[] myProperties = myType.GetProperties();
            PlugInPropertyAttribute attr;
            //
            foreach (System.Reflection.PropertyInfo prop in myProperties)
            {
                attr = GetPlugInPropertyAttributeDefinition(prop);
                if (attr != null)
                {
                    if (!string.IsNullOrEmpty(attr.Name))
                    {
                        // Dictionary.Add throws ArgumentException if two properties resolve to the
                        // same key, for example an attribute named "Url" on one property and a
                        // second property literally named Url.
                        dictPropInfo.Add(attr.Name, prop);
                        dictMyPropAttr.Add(attr.Name, attr);
                    }
                    else
                    {
                        dictPropInfo.Add(prop.Name, prop);
                        dictMyPropAttr.Add(prop.Name, attr);
                    }
                }
            }
            System.Reflection.PropertyInfo propInfo;
            foreach (PlugInPropertyConfig conf in inConfig.LocatorProperties)
            {
                if (dictPropInfo.ContainsKey(conf.Name))
                {
                    propInfo = dictPropInfo[conf.Name];
                    // The attribute map is keyed exactly like the property map, so this lookup
                    // cannot miss once ContainsKey succeeded.
                    SetPropertyValue(propInfo, conf.Value, dictMyPropAttr[conf.Name].SerializationTypeConverter);
                }
            }
        }

        /// <summary>
        /// Returns a new section holding one entry per attributed property, in the order
        /// GetProperties reports them.
        /// </summary>
        public PlugInSpecificConfig ConvertToConfigSection()
        {
            PlugInSpecificConfig ret = new PlugInSpecificConfig();
            SerializePropertiesIntoConfig(ret);

            return ret;
        }

        public void UpdateConfigSection(PlugInSpecificConfig inConfig)
        {
            // Clearing first means the section ends up holding exactly the current properties; any
            // entry that no property maps to is dropped.
            inConfig.LocatorProperties.Clear();
            SerializePropertiesIntoConfig(inConfig);
        }

        /// <summary>
        /// Shared writer for both config methods. A null value is stored as an empty string,
        /// whichever conversion path applies.
        /// </summary>
        private void SerializePropertiesIntoConfig(PlugInSpecificConfig inConfig)
        {
            System.Type myType = this.GetType();
            System.Reflection.PropertyInfo[] myProperties = myType.GetProperties();
            string propName;
            PlugInPropertyAttribute attr;
            PlugInPropertyConfig config_PlugInProperty;
            foreach (System.Reflection.PropertyInfo prop in myProperties)
            {
                attr = GetPlugInPropertyAttributeDefinition(prop);
                if (attr != null)
                {
                    config_PlugInProperty = new PlugInPropertyConfig();
                    propName = "";
                    if (string.IsNullOrEmpty(attr.Name))
                    {
                        propName = prop.Name;
                    }
                    else
                    {
                        propName = attr.Name;
                    }
                    config_PlugInProperty.Name = propName;
                    object o = prop.GetValue(this, null);
                    if (attr.SerializationTypeConverter != null) //serialize with explicit converter
                    {
                        if (o == null)
                        {
                            config_PlugInProperty.Value = "";
                        }
                        else
                        {
                            // The context lets the converter see this instance and the property's
                            // descriptor; it offers no services.
                            MyContext context = new MyContext(this, TypeDescriptor.GetProperties(myType)[prop.Name], null);

                            TypeConverter converter = ((TypeConverter)Activator.CreateInstance(attr.SerializationTypeConverter));
                            config_PlugInProperty.Value = converter.ConvertToString(context, o);
                        }
                    }
                    else //attempt default serializing
                    {
                        if (o != null)
                        {
                            // ToString uses the current culture, as Convert.ChangeType does on
                            // reading, so a double such as 1.5 keeps its decimal separator across
                            // a round trip only under the same culture.
                            config_PlugInProperty.Value = prop.GetValue(this, null).ToString();
                        }
                        else
                        {
                            config_PlugInProperty.Value = "";
                        }
                    }
                    inConfig.LocatorProperties.Add(config_PlugInProperty);
                }
            }
        }
        #region IXmlSerializable Members

        /// <summary>
        /// Returns null, as is usual for IXmlSerializable; the XML shape is fixed by ReadXml and
        /// WriteXml.
        /// </summary>
        public XmlSchema GetSchema()
        {
            return null;
        }

        /// <summary>
        /// Expects a wrapper element whose Property children each carry Name and Value attributes,
        /// the form written by WriteXml.
        /// </summary>
        public void ReadXml(System.Xml.XmlReader reader)
        {
            //Find all my properties
            System.Type myType = this.GetType();
            System.Reflection.PropertyInfo[] myProperties = myType.GetProperties();
            Dictionary<string, System.Reflection.PropertyInfo> dictPropInfo = new Dictionary<string, System.Reflection.PropertyInfo>();
            Dictionary<string, PlugInPropertyAttribute> dictMyPropAttr = new Dictionary<string, PlugInPropertyAttribute>();
            PlugInPropertyAttribute attr;
            //
            string propNameLookup;
            foreach (System.Reflection.PropertyInfo prop in myProperties)
            {
                attr = GetPlugInPropertyAttributeDefinition(prop);
                if (attr != null)
                {
                    propNameLookup = "";
                    if (string.IsNullOrEmpty(attr.Name))
                    {
                        propNameLookup = prop.Name;
                    }
                    else
                    {
                        propNameLookup = attr.Name;
                    }
                    dictPropInfo.Add(propNameLookup, prop);
                    dictMyPropAttr.Add(propNameLookup, attr);
                }
            }

            string propName, propValue;
            System.Reflection.PropertyInfo propInfo;
            // The wrapper element is consumed; ReadToNextSibling then walks only siblings at the
            // same depth, so nested Property elements are not read.
            reader.MoveToContent();
            // Must be read before ReadStartElement, which moves the reader off the wrapper; an
            // empty wrapper has no end tag for ReadEndElement to consume.
            bool isEmptyWrapper = reader.IsEmptyElement;
            reader.ReadStartElement();
            if (isEmptyWrapper)
            {
                return;
            }
            reader.MoveToContent();
            // Starts at the first child if it is a Property element, otherwise skips forward to
            // the first Property sibling; when there is none, the loop never runs.
            if (reader.NodeType == XmlNodeType.Element && (reader.Name == "Property" || reader.ReadToNextSibling("Property")))
            {
                do
                {
                    propName = reader.GetAttribute("Name");
                    propValue = reader.GetAttribute("Value");
                    // A Name that no attributed property maps to throws KeyNotFoundException,
                    // unlike the config constructor, which skips such entries.
                    propInfo = dictPropInfo[propName];

                    SetPropertyValue(propInfo, propValue, dictMyPropAttr[propName].SerializationTypeConverter);
                } while (reader.ReadToNextSibling("Property"));
            }
            reader.ReadEndElement();
        }


        /// <summary>
        /// Writes only the inner Property elements, for example &lt;Property Name="Url"
        /// Value="..."/&gt;; the enclosing element is written by whoever serializes this object.
        /// </summary>
        public void WriteXml(System.Xml.XmlWriter writer)
        {
            //Find all my properties
            System.Type myType = this.GetType();
            System.Reflection.PropertyInfo[] myProperties = myType.GetProperties();

            PlugInPropertyAttribute attr;
            string propName;
            foreach (System.Reflection.PropertyInfo prop in myProperties)
            {
                attr = GetPlugInPropertyAttributeDefinition(prop);
                if (attr != null)
                {
                    writer.WriteStartElement("Property");
                    propName = "";
                    if (string.IsNullOrEmpty(attr.Name))
                    {
                        propName = prop.Name;
                    }
                    else
                    {
                        propName = attr.Name;
                    }
                    writer.WriteAttributeString("Name", propName);
                    object o = prop.GetValue(this, null);
                    if (attr.SerializationTypeConverter != null) //serialize with explicit converter
                    {
                        if (o == null)
                        {
                            writer.WriteAttributeString("Value", "");
                        }
                        else
                        {
                            MyContext context = new MyContext(this, TypeDescriptor.GetProperties(myType)[prop.Name], null);

                            TypeConverter converter = ((TypeConverter)Activator.CreateInstance(attr.SerializationTypeConverter));
                            writer.WriteAttributeString("Value", converter.ConvertToString(context, o));
                        }
                    }
                    else //attempt default serializing
                    {
                        if (o != null)
                        {
                            writer.WriteAttributeString("Value", prop.GetValue(this, null).ToString());
                        }
                        else
                        {
                            writer.WriteAttributeString("Value", "");
                        }
                    }
                    writer.WriteEndElement();
                }
            }
        }

        #endregion

        #region Property and Value Manipulation
        /// <summary>
        /// Inherited attributes count, so an override of an attributed property stays stored.
        /// AllowMultiple is false, so at most one attribute is found.
        /// </summary>
        private PlugInPropertyAttribute GetPlugInPropertyAttributeDefinition(System.Reflection.PropertyInfo propertyInfo)
        {
            object[] attrs = propertyInfo.GetCustomAttributes(typeof(PlugInPropertyAttribute), true);
            if (attrs == null)
            {
                return null;
            }
            else
            {
                if (attrs.Length == 0)
                {
                    return null;
                }
                else
                {
                    return (PlugInPropertyAttribute)attrs[0];
                }
            }
        }

        private void SetPropertyValue(PropertyInfo propertyInfo, string value, Type inTypeConverterType)
        {
            // The descriptor comes from the property's declaring type, so a converter receives the
            // same context shape as on writing.
            MyContext context = new MyContext(this, TypeDescriptor.GetProperties(propertyInfo.DeclaringType)[propertyInfo.Name], null);
            if (inTypeConverterType != null) // attempt deserialization via type converter
            {
                TypeConverter converter = ((TypeConverter)Activator.CreateInstance(inTypeConverterType));
                propertyInfo.SetValue(this, converter.ConvertFromString(context, value), null);
            }
            else // attempt default deserialization
            {
                // Works for IConvertible targets such as int, bool or double; other types need a
                // SerializationTypeConverter. An empty string for a numeric property throws
                // FormatException.
                propertyInfo.SetValue(this, Convert.ChangeType(value, propertyInfo.PropertyType), null);
            }

        }

        #endregion


        /// <summary>
        /// The base implementation returns an empty string; derived settings classes override it to
        /// report their own checks.
        /// </summary>
        public virtual string ValidateSettings()
        {
            return "";
        }

        #region IDisposable Members

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        private void Dispose(bool disposing)
        {
            if (!disposed)
            {
                disposed = true;
            }
        }

        #endregion

        /// <summary>
        /// Assigns each DefaultValueAttribute value as-is, with no conversion, so its boxed type
        /// must fit the property: [DefaultValue(10)] on an int sets 10, but on a double SetValue
        /// throws ArgumentException.
        /// </summary>
        public static void SetDefaultValues(PlugInProperties inProperties)
        {
            Type myType = inProperties.GetType();
            PropertyInfo[] myProperties = myType.GetProperties();
            Attribute[] attrs;
            foreach (PropertyInfo prop in myProperties)
            {
                attrs = (Attribute[])prop.GetCustomAttributes(typeof(System.ComponentModel.DefaultValueAttribute), true);
                if ((attrs != null) && (attrs.Length == 1))
                {
                    prop.SetValue(inProperties, ((System.ComponentModel.DefaultValueAttribute)attrs[0]).Value, null);
                }
            }
        }

        /// <summary>
        /// Like SetDefaultValues, but limited to properties that carry both ResetToDefaultAttribute
        /// and DefaultValueAttribute; all other properties are left untouched.
        /// </summary>
        public static void ApplyResetDefaultValues(PlugInProperties inProperties)
        {
            Type myType = inProperties.GetType();
            PropertyInfo[] myProperties = myType.GetProperties();
            Attribute[] attrs;
            foreach (PropertyInfo prop in myProperties)
            {
                attrs = (Attribute[])prop.GetCustomAttributes(typeof(ResetToDefaultAttribute), true);
                if ((attrs != null) && (attrs.Length == 1))
                {
                    attrs = (Attribute[])prop.GetCustomAttributes(typeof(System.ComponentModel.DefaultValueAttribute), true);
                    if ((attrs != null) && (attrs.Length == 1))
                    {
                        prop.SetValue(inProperties, ((System.ComponentModel.DefaultValueAttribute)attrs[0]).Value, null);
                    }
                }
            }
        }


        #region ICustomTypeDescriptor Members

        /// <summary>
        /// Each member here passes true for noCustomTypeDesc, so TypeDescriptor reads the class's
        /// own metadata instead of calling back into this implementation.
        /// </summary>
        public AttributeCollection GetAttributes()
        {
            return TypeDescriptor.GetAttributes(this, true);
        }

        public string GetClassName()
        {
            return TypeDescriptor.GetClassName(this, true);
        }

        public string GetComponentName()
        {
            return TypeDescriptor.GetComponentName(this, true);
        }

        public TypeConverter GetConverter()
        {
            return TypeDescriptor.GetConverter(this, true);
        }

        public EventDescriptor GetDefaultEvent()
        {
            return TypeDescriptor.GetDefaultEvent(this, true);
        }

        public PropertyDescriptor GetDefaultProperty()
        {
            return TypeDescriptor.GetDefaultProperty(this, true);
        }

        public object GetEditor(Type editorBaseType)
        {
            return TypeDescriptor.GetEditor(this, editorBaseType, true);
        }

        public EventDescriptorCollection GetEvents(Attribute[] attributes)
        {
            return TypeDescriptor.GetEvents(this, attributes, true);
        }

        public EventDescriptorCollection GetEvents()
        {
            return TypeDescriptor.GetEvents(this, true);
        }
        /// <summary>
        /// Filled on the first GetProperties call and returned by every later call, whatever
        /// attributes filter is passed then.
        /// </summary>
        private PropertyDescriptorCollection _propCache;

        /// <summary>
        /// Wraps every descriptor in LoadFromSafePropertyDescriptor and orders them by
        /// PropertyOrderAttribute, with unmarked properties counting as 0, then by name.
        /// </summary>
        public PropertyDescriptorCollection GetProperties(Attribute[] attributes)
        {
            PropertyDescriptorCollection properties = _propCache;
            if (properties != null)
                return properties;

            List<PropertyOrderPair> orderedProperties = new List<PropertyOrderPair>();
            properties = new PropertyDescriptorCollection(null);
            foreach (PropertyDescriptor descriptor in TypeDescriptor.GetProperties(this, attributes, true))
            {
                Attribute attr = descriptor.Attributes[typeof(PropertyOrderAttribute)];
                if (attr != null)
                {
                    PropertyOrderAttribute poAttr = (PropertyOrderAttribute)attr;
                    orderedProperties.Add(
                        new PropertyOrderPair(descriptor.Name, poAttr.Order, new LoadFromSafePropertyDescriptor(descriptor)));
                }
                else
                {
                    //Property without explicit order, set order to 0.
                    orderedProperties.Add(
                        new PropertyOrderPair(descriptor.Name, 0, new LoadFromSafePropertyDescriptor(descriptor)));
                }
            }

            // CompareTo sorts descending, so Reverse yields ascending order: orders 2, 0, 1 sort
            // to 2, 1, 0 and reverse to 0, 1, 2, with equal orders ending alphabetical.
            orderedProperties.Sort();
            orderedProperties.Reverse(); // Property order performed outer most first

            foreach (PropertyOrderPair pair in orderedProperties)
            {
                properties.Add(pair._PD);
            }
            _propCache = properties;
            return properties;
        }

        /// <summary>
        /// Goes through the interface with a null filter, so it shares the same cache.
        /// </summary>
        public PropertyDescriptorCollection GetProperties()
        {
            return ((ICustomTypeDescriptor)this).GetProperties(null);
        }

        /// <summary>
        /// Every descriptor belongs to this object itself; it has no nested owners.
        /// </summary>
        public object GetPropertyOwner(PropertyDescriptor pd)
        {
            return this;
        }

        #endregion
    }


    /// <summary>
    /// Used to make sure properties coming from my assemblies don't have
    /// identity troubles (i.e. load it here, and again later somewhere else)
    /// by defining the type I want off the bat.
    /// 
    /// In general, this serves no specific purpose, but allows me to add 
    /// smart properties when necessary.  For example, if a property is 
    /// generally a list, but is selected to be equal to a certain value, 
    /// that property will be greyed, or a certain editor's GetEditor call
    /// will return null, general information could be collected about a
    /// property to cause certain valid only actions.
    /// 
    /// Basically, its a checkpoint before returning the raw property to 
    /// the calling PropertyGrid object.
    /// 
    /// In general, this is only applicable for a custom UI editor, not 
    /// for a plug-in that is designed to be exist as a stand alone entity.
    /// </summary>
    internal class LoadFromSafePropertyDescriptor : System.ComponentModel.PropertyDescriptor
    {

        /// <summary>
        /// Wrapped descriptor; every member forwards to it except GetEditor and Converter.
        /// </summary>
        PropertyDescriptor _Prop;

        public LoadFromSafePropertyDescriptor(PropertyDescriptor inProp)
            : base(inProp)
        {
            _Prop = inProp;
        }


        public override bool CanResetValue(object component)
        {
            return _Prop.CanResetValue(component);
        }

        public override Type ComponentType
        {
            get { return _Prop.ComponentType; }
        }

        public override object GetValue(object component)
        {
            return _Prop.GetValue(component);
        }

        public override bool IsReadOnly
        {
            get { return _Prop.IsReadOnly; }
        }

        public override Type PropertyType
        {
            get { return _Prop.PropertyType; }
        }

        public override void ResetValue(object component)
        {
            _Prop.ResetValue(component);
        }

        public override void SetValue(object component, object value)
        {
            _Prop.SetValue(component, value);
        }

        public override bool ShouldSerializeValue(object component)
        {
            return _Prop.ShouldSerializeValue(component);
        }

        /// <summary>
        /// A PlugInEditorAttribute whose base type matches wins, and a new editor instance is made
        /// on each call; otherwise the wrapped descriptor decides.
        /// </summary>
        public override object GetEditor(Type editorBaseType)
        {
            foreach (Attribute attr in _Prop.Attributes)
            {
                if (attr as PlugInEditorAttribute != null)
                {
                    PlugInEditorAttribute epAttr = (PlugInEditorAttribute)attr;
                    // Comparing AssemblyQualifiedName strings rather than Type objects lets a base
                    // type loaded a second time, for example through Assembly.LoadFrom, still
                    // match.
                    if (epAttr.EditorBaseType.AssemblyQualifiedName == editorBaseType.AssemblyQualifiedName)
                    {
                        return Activator.CreateInstance(epAttr.EditorType);
                    }
                }
            }
            return _Prop.GetEditor(editorBaseType);

        }

        /// <summary>
        /// The first PlugInTypeConverterAttribute found supplies a new converter on each access;
        /// without one, the wrapped descriptor's converter is used.
        /// </summary>
        public override TypeConverter Converter
        {
            get
            {
                foreach (Attribute attr in _Prop.Attributes)
                {
                    if (attr as PlugInTypeConverterAttribute != null)
                    {
                        PlugInTypeConverterAttribute tcAttr = (PlugInTypeConverterAttribute)attr;
                        return (TypeConverter)Activator.CreateInstance(tcAttr.TypeConverterType);
                    }
                }
                return _Prop.Converter;
            }
        }
    }

    /// <summary>
    /// Provides a custom Editor Attribute that allows an assigned custom 
    /// editor to configure the current plug in.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property)]
    public class PlugInEditorAttribute : Attribute
    {
        /// <summary>
        /// The editor to create, and the editor base type that a property grid's GetEditor request
        /// must name for it to be used.
        /// </summary>
        private Type _EditorType, _EditorBaseType;

        public PlugInEditorAttribute(Type inEditorType, Type inEditorBaseType)
        {
            _EditorType = inEditorType;
            _EditorBaseType = inEditorBaseType;
        }

        public Type EditorType
        {
            get { return _EditorType; }
        }

        public Type EditorBaseType
        {
            get { return _EditorBaseType; }
        }
    }

    /// <summary>
    /// Provides a custom TypeConverter Attribute that allows an assigned custom 
    /// converter to be used when displaying values for the current plug in.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property)]
    public class PlugInTypeConverterAttribute : Attribute
    {
        private Type _EditorType;

        public PlugInTypeConverterAttribute(Type inTypeConverterType)
        {
            _EditorType = inTypeConverterType;
        }

        public Type TypeConverterType
        {
            get { return _EditorType; }
        }
    }

    /// <summary>
    /// Flags a property to be ordered in the property grid.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property)]
    public class PropertyOrderAttribute : Attribute
    {
        private int _order;
        /// <summary>
        /// Sort key for the property grid: lower values are shown first, and properties without
        /// this attribute count as 0, so negative orders come before them.
        /// </summary>
        public PropertyOrderAttribute(int order)
        {
            _order = order;
        }

        public int Order { get { return _order; } }
    }

    /// <summary>
    /// Denotes a property to be resetable to its default value.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property)]
    public class ResetToDefaultAttribute : Attribute
    {
        /// <summary>
        /// Marker only; ApplyResetDefaultValues checks for it and uses the property's
        /// DefaultValueAttribute.
        /// </summary>
        public ResetToDefaultAttribute()
            : base()
        {
        }
    }



    /// <summary>
    /// Minimal type-descriptor context handed to TypeConverters during conversion: it exposes the
    /// instance and property descriptor, reports no services and no container, and lets every
    /// change proceed.
    /// </summary>
    internal class MyContext : ITypeDescriptorContext, IServiceProvider
    {
        private IContainer _Container;
        private object _Instance;
        private PropertyDescriptor _Prop;

        public MyContext(object inInstance, PropertyDescriptor inProp, IContainer inContainer)
        {
            _Instance = inInstance;
            _Container = inContainer;
            _Prop = inProp;
        }
        #region ITypeDescriptorContext Members

        public IContainer Container
        {
            get
            {
                return _Container;
            }
        }

        public object Instance
        {
            get
            {
                return _Instance;
            }
        }

        public void OnComponentChanged()
        { }

        /// <summary>
        /// Always allows the change; nothing is told about it.
        /// </summary>
        public bool OnComponentChanging()
        {
            return true;
        }

        public PropertyDescriptor PropertyDescriptor
        {
            get
            {
                return _Prop;
            }
        }

        #endregion

        #region IServiceProvider Members

        /// <summary>
        /// No services are offered, so converters that need one get null.
        /// </summary>
        public object GetService(Type serviceType)
        {
            return null;
        }

        #endregion
    }



    /// <summary>
    /// Sort item pairing a wrapped descriptor with its order and name for GetProperties.
    /// </summary>
    internal class PropertyOrderPair : IComparable
    {
        private int _order;
        private string _name;
        internal LoadFromSafePropertyDescriptor _PD;

        public string Name
        {
            get { return _name; }
        }


        public PropertyOrderPair(string name, int order, LoadFromSafePropertyDescriptor inPD)
        {
            _order = order;
            _name = name;
            _PD = inPD;
        }

        public override string ToString()
        {
            return _order.ToString() + " " + _name;
        }

        #region IComparable Members

        /// <summary>
        /// Compares other against this, so List.Sort puts higher orders, and within equal orders
        /// later names, first. Any argument that is not a PropertyOrderPair throws
        /// InvalidCastException.
        /// </summary>
        public int CompareTo(object obj)
        {
            int otherOrder = ((PropertyOrderPair)obj)._order;
            if (otherOrder == _order)
            {
                string otherName = ((PropertyOrderPair)obj)._name;
                return otherName.CompareTo(this._name);
            }
            else
            {
                return otherOrder.CompareTo(this._order);
            }
        }

        #endregion
    }


}
