using System;
using System.Drawing.Design;
using System.ComponentModel;
using System.Xml;
using System.Security.Permissions;
using ZALLETIA.GazOps.Desktop.StandardUI;

namespace ZALLETIA.LocatorHub.Locator.GazOps
{
    /// <summary>
    /// Converts a GazOpsConfiguration to and from its ConfigurationString XML so it can be stored
    /// as a string property.
    /// </summary>
    public class GazOpsConfigurationTypeConverter : TypeConverter
    {
        public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType)
        {
            if (sourceType == typeof(String))
            {
                return true;
            }
            return base.CanConvertFrom(context, sourceType);
        }

        public override object ConvertFrom(ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value)
        {
            if (value is String)
            {
                // "" reads back as null, as null is written as "".
                if (String.IsNullOrEmpty((String)value))
                {
                    return null;
                }
                GazOpsConfiguration configuration = new GazOpsConfiguration();
                configuration.ConfigurationString = (String)value;
                return configuration;
            }
            return base.ConvertFrom(context, culture, value);
        }

        [PermissionSet(SecurityAction.Demand, Name = "FullTrust")]
        public override object ConvertTo(ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value, Type destinationType)
        {
            if (destinationType == typeof(String))
            {
                if (value == null)
                {
                    return "";
                }
                return ((GazOpsConfiguration)value).ConfigurationString;
            }
            return base.ConvertTo(context, culture, value, destinationType);
        }
    }

    /// <summary>
    /// Opens the gazetteer configure dialog modally for a GazOpsConfiguration property.
    /// </summary>
    public class GazOpsConfigurationUIEditor : UITypeEditor
    {
        [PermissionSet(SecurityAction.Demand, Name = "FullTrust")]
        public override UITypeEditorEditStyle GetEditStyle(System.ComponentModel.ITypeDescriptorContext context)
        {
            // Always display in modal form
            return UITypeEditorEditStyle.Modal;
        }

        /// <summary>
        /// Shows the dialog with the current configuration XML; on OK returns a new
        /// GazOpsConfiguration holding the XML the dialog returns, on cancel the value passed in.
        /// </summary>
        [PermissionSet(SecurityAction.Demand, Name = "FullTrust")]
        public override Object EditValue(ITypeDescriptorContext context, IServiceProvider provider, Object value)
        {
            string current = "";
            if (value != null)
            {
                current = ((GazOpsConfiguration)value).ConfigurationString;
            }
            StandardDialogs dialogs = new StandardDialogs("LocatorHub", "LocatorHub", null, null);
            XmlDocument configured = dialogs.ShowGazetteerConfigureDialog("GazOps Configuration", current, null);
            if (configured == null)
            {
                return value;
            }
            GazOpsConfiguration configuration = new GazOpsConfiguration();
            configuration.ConfigurationString = configured.OuterXml;
            return configuration;
        }
    }
}
