using System;
using System.Drawing.Design;
using System.ComponentModel;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Xml;
using System.IO;
using System.Security.Permissions;

namespace ZALLETIA.LocatorHub.Kernal.Configuration
{
    /// <summary>
    /// Converts a List&lt;ResolutionDefinition&gt; to and from XML text so it can be stored as a
    /// string property.
    /// </summary>
    public class ResolutionDefinitionTypeConverter : TypeConverter
    {
        public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType)
        {
            if (sourceType == typeof(String))
            {
                return true;
            }
            return base.CanConvertFrom(context, sourceType);
        }

        public override bool CanConvertTo(ITypeDescriptorContext context, Type destinationType)
        {
            if (destinationType == typeof(String))
            {
                return true;
            }
            return base.CanConvertTo(context, destinationType);
        }

        public override object ConvertFrom(ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value)
        {
            if (value is String)
            {
                return ConvertFromString((String)value);
            }
            return base.ConvertFrom(context, culture, value);
        }

        [PermissionSet(SecurityAction.Demand, Name = "FullTrust")]
        public override object ConvertTo(ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value, Type destinationType)
        {
            if (destinationType == typeof(String))
            {
                // The value must be a List<ResolutionDefinition> or null; any other type throws
                // InvalidCastException.
                return ConvertIntoString((List<ResolutionDefinition>)value);
            }
            return base.ConvertTo(context, culture, value, destinationType);
        }

        private String ConvertIntoString(List<ResolutionDefinition> inDefinition)
        {
            if (inDefinition == null)
            {
                // Null becomes "" and "" reads back as null, so null survives a round trip; an
                // empty list becomes "<ResolutionDefinitions />" and reads back as an empty list.
                return "";
            }
            XmlDocument xmlDocument = new XmlDocument();
            using (MemoryStream xmlMemoryStream = new MemoryStream())
            {
                using (XmlTextWriter writer = new XmlTextWriter(xmlMemoryStream, System.Text.Encoding.UTF8))
                {
                    writer.WriteStartElement("ResolutionDefinitions");
                    foreach (ResolutionDefinition definition in inDefinition)
                    {
                        writer.WriteStartElement("ResolutionDefinition");
                        writer.WriteAttributeString("TargetName", definition.TargetName);
                        writer.WriteAttributeString("Condition", definition.Condition);
                        writer.WriteAttributeString("Rank", definition.Rank.ToString());
                        writer.WriteEndElement();
                    }
                    writer.WriteEndElement();
                    // The writer must be flushed before the rewind, or the document would load
                    // incomplete output. One definition gives
                    // <ResolutionDefinitions><ResolutionDefinition TargetName="A" Condition="N/A"
                    // Rank="5" /></ResolutionDefinitions>.
                    writer.Flush();

                    xmlMemoryStream.Seek(0, SeekOrigin.Begin);

                    xmlDocument.Load(xmlMemoryStream);
                    return xmlDocument.OuterXml;
                }
            }
        }

        private List<ResolutionDefinition> ConvertFromString(String inString)
        {
            if (String.IsNullOrEmpty(inString))
            {
                return null;
            }
            XmlDocument xmlDocument = new XmlDocument();
            // With no resolver, external resources referenced by the text are not fetched.
            xmlDocument.XmlResolver = null;
            List<ResolutionDefinition> definitions = new List<ResolutionDefinition>();
            xmlDocument.LoadXml(inString);
            // The root element must be ResolutionDefinitions; any other root yields an empty list.
            foreach (XmlNode node in xmlDocument.SelectNodes("./ResolutionDefinitions/ResolutionDefinition"))
            {
                // A missing attribute reads as "", so a missing Condition becomes "" rather than
                // "N/A", and a missing or non-numeric Rank throws FormatException.
                ResolutionDefinition definition = new ResolutionDefinition(FetchAttributeValue(node, "TargetName"), FetchAttributeValue(node, "Condition"), int.Parse(FetchAttributeValue(node, "Rank")));
                definitions.Add(definition);
            }
            return definitions;
        }
        private string FetchAttributeValue(XmlNode inNode, string inAttributeName)
        {
            if (inNode == null)
            {
                return "";
            }
            else if (inNode.Attributes.GetNamedItem(inAttributeName) == null)
            {
                return "";
            }
            else
            {
                return inNode.Attributes.GetNamedItem(inAttributeName).InnerText;
            }
        }
    }
    /// <summary>
    /// Opens the editor form modally for a List&lt;ResolutionDefinition&gt; property.
    /// </summary>
    public class ResolutionDefinitionUIEditor : UITypeEditor
    {
        /// <summary>
        /// Indicates whether the UITypeEditor provides a form-based (modal) dialog, drop down dialog,
        /// or no UI dialog box.
        /// </summary>
        /// <param name="context">A <see cref=" System.Drawing.Design.UITypeEditorEditStyle "/>that
        /// indicates the style of editing that this editor requires.</param>
        /// <returns> A <see cref=" System.Drawing.Design.UITypeEditorEditStyle "/> value
        /// that indicates the style of editor used by <see cref=" System.Drawing.Design.UITypeEditor.EditValue(System.IServiceProvider,System.Object) "/>.</returns>
        [PermissionSet(SecurityAction.Demand, Name = "FullTrust")]
        public override UITypeEditorEditStyle GetEditStyle(System.ComponentModel.ITypeDescriptorContext context)
        {
            // Always display in modal form
            return UITypeEditorEditStyle.Modal;
        }

        /// <summary>
        /// Edits the specified object's value using the editor style indicated by <see cref="GetEditStyle"/>.
        /// </summary>
        /// <param name="context">An <see cref="ITypeDescriptorContext"/> that can be used to gain additional context information.</param>
        /// <param name="provider">An <see cref="IServiceProvider"/> that this editor can use to obtain services.</param>
        /// <param name="value">The list of <see cref="ResolutionDefinition"/> being edited.</param>
        /// <returns></returns>
        [PermissionSet(SecurityAction.Demand, Name = "FullTrust")]
        public override Object EditValue(ITypeDescriptorContext context, IServiceProvider provider, Object value)
        {
            // A null value opens the form with an empty list.
            using (ResolutionDefinitionEditorForm form = new ResolutionDefinitionEditorForm((List<ResolutionDefinition>)value))
            {
                // Executes the editor form as a dialog, and if the user clicks the OK button then returns
                // the changed ResolutionDefinition collection as the new value.
                if (form.ShowDialog() == DialogResult.OK)
                {
                    return form.Resolutions;
                }
                else
                {
                    // On cancel, the same reference is returned, so the edited property keeps its
                    // original value.
                    return value;
                }
            }
        }
    }
}
