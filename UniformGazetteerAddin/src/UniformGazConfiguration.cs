/*
 * Holds the user settings shared by every toolbar control through the lazily created Current
 * instance, whose constructor loads them from an XML file under the user's application data
 * folder. Controls change properties such as UseFlash, UsePan or LastLocatorId and then call Save,
 * which rewrites the whole file from the current values. Load and Save report failures through
 * UniformGazExtension.ShowError instead of throwing, so a failed load can leave properties at
 * their defaults or only partly filled.
 */
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Desktop.AddIns;
using ESRI.ArcGIS.Geometry;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using UniformGazetteerAddin.Properties;

namespace UniformGazetteerAddin
{
    internal class UniformGazConfiguration
    {
        /// <summary>
        /// Locators stays null when reading an existing file fails before the list is created, for
        /// example on malformed XML.
        /// </summary>
        public List<OnlineLocator> Locators { get; set; }

        public bool UsePan { get; set; }

        public bool UseFuzzy { get; set; }

        public bool UseFlash { get; set; }

        public bool UseCallout { get; set; }

        public string UserName { get; set; }

        public string Password { get; set; }

        public string LastLocatorId { get; set; }


        /// <summary>
        /// ZoomScale is the map scale. It is 1250 when the file is missing or its zoomscale
        /// attribute is empty, and 0 when the file has no Uniform element.
        /// </summary>
        public int ZoomScale { get; set; }

        private static UniformGazConfiguration _Config;

        private const string CONFIG_SAVE_PATH = "\\ZALLETIA\\UniformGazToolbar\\";
        private const string CONFIG_FILE_NAME = "UniformGazConfig.xml";
        private const int CONFIG_DEFAULT_ZOOM = 1250;

        /// <summary>
        /// Return the current Configuration
        /// </summary>
        public static UniformGazConfiguration Current
        {
            get
            {
                // The first read of Current constructs the instance, which loads the file. Later
                // reads return the same object, so every control sees changes made by any other.
                if (_Config == null)
                {
                    _Config = new UniformGazConfiguration();
                }
                return _Config;
            }
        }

        /// <summary>
        /// Load the configuration from the XML File
        /// </summary>
        public UniformGazConfiguration()
        {
            Load();
        }

        /// <summary>
        /// Save the current configuration to the XML File
        /// </summary>
        public void Save()
        {
            try
            {
                XmlDocument doc = new XmlDocument();

                // The document is built in memory and then parsed back into an XmlDocument that
                // writes the file, so a failure while building it stops before the file on disk is
                // touched.
                using (MemoryStream fout = new MemoryStream())
                {
                    using (XmlTextWriter writer = new XmlTextWriter(fout, System.Text.Encoding.UTF8))
                    {
                        writer.WriteStartElement("UniformGazConfiguration");

                        //Write Configuration
                        writer.WriteStartElement("Uniform");
                        // Booleans are written with bool.ToString as "True" or "False", which
                        // Convert.ToBoolean in Load reads back.
                        writer.WriteAttributeString("usefuzzy", UseFuzzy.ToString());
                        writer.WriteAttributeString("usepan", UsePan.ToString());
                        writer.WriteAttributeString("useflash", UseFlash.ToString());
                        // LastLocatorId is null when an existing file lacked the Uniform element;
                        // it is then written as an empty value.
                        writer.WriteAttributeString("lastlocatorid", LastLocatorId ?? string.Empty);
                        writer.WriteAttributeString("zoomscale",ZoomScale.ToString());
                        writer.WriteEndElement();

                        writer.WriteStartElement("Locators");
                        //Write Locators
                        foreach (OnlineLocator onlineLocator in Locators)
                        {
                            writer.WriteStartElement("Locator");
                            writer.WriteAttributeString("Name", onlineLocator.Name);
                            writer.WriteAttributeString("Description", onlineLocator.Description);
                            writer.WriteAttributeString("LocatorId", onlineLocator.GazId);
                            writer.WriteAttributeString("Url", onlineLocator.Url);
                            writer.WriteAttributeString("Username", onlineLocator.Username);
                            writer.WriteAttributeString("Password", onlineLocator.Password);

                            //Write Targets
                            writer.WriteStartElement("Targets");
                            foreach (string target in onlineLocator.Targets)
                            {
                                writer.WriteStartElement("Target");
                                writer.WriteString(target);
                                writer.WriteEndElement();
                            }
                            writer.WriteEndElement();

                            //End Locator
                            writer.WriteEndElement();
                        }
                        writer.WriteEndElement();
                        writer.WriteEndElement();

                        // Flush pushes the writer's buffered output into the stream, and the seek
                        // rewinds it. Without both, doc.Load would read from the end or see a
                        // partial document.
                        writer.Flush();
                        fout.Seek(0, SeekOrigin.Begin);

                        doc.Load(fout);
                        // The folder under application data is created on the first save;
                        // CreateDirectory also creates any missing parent folders.
                        if (!Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + CONFIG_SAVE_PATH))
                        {
                            Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + CONFIG_SAVE_PATH);
                        }
                        doc.Save(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + CONFIG_SAVE_PATH + CONFIG_FILE_NAME);
                    }
                }
            }
            catch (Exception e)
            {
                UniformGazExtension.ShowError(e);
            }
        }

        /// <summary>
        /// Load local XML into scope
        /// </summary>
        internal void Load()
        {
            try
            {
                XmlDocument doc = new XmlDocument();
                // With no resolver, the document does not fetch external resources such as DTDs
                // referenced by the file.
                doc.XmlResolver = null;
                string savePath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + CONFIG_SAVE_PATH + CONFIG_FILE_NAME;
                if (File.Exists(savePath))
                {
                    doc.Load(savePath);

                    // A file without a Locators element makes the loop below throw on the null
                    // node, leaving Locators empty and the settings below unread.
                    XmlNode locatorsNode = doc.SelectSingleNode("./UniformGazConfiguration/Locators");
                    Locators = new List<OnlineLocator>();
                    foreach (XmlNode locatorNode in locatorsNode.SelectNodes("./Locator"))
                    {
                        var onlineLocator = new OnlineLocator();
                        onlineLocator.Name = FetchAttributeValue(locatorNode, "Name");
                        onlineLocator.Description = FetchAttributeValue(locatorNode, "Description");
                        onlineLocator.GazId = FetchAttributeValue(locatorNode, "LocatorId");
                        onlineLocator.Url = FetchAttributeValue(locatorNode, "Url");
                        onlineLocator.Username = FetchAttributeValue(locatorNode, "Username");
                        onlineLocator.Password = FetchAttributeValue(locatorNode, "Password");
                        // A Locator element with no Targets child throws the same way, ending the
                        // load at that locator.
                        var targetsNode = locatorNode.SelectSingleNode("./Targets");
                        //Restore Targets
                        foreach (XmlNode target in targetsNode.SelectNodes("./Target"))
                        {
                            onlineLocator.Targets.Add(target.InnerText);
                        }

                        Locators.Add(onlineLocator);
                    }

                    XmlNode configNode = doc.SelectSingleNode("./UniformGazConfiguration/Uniform");
                    // Without a Uniform element, the flags stay false, LastLocatorId stays null
                    // and ZoomScale stays 0.
                    if (configNode != null)
                    {
                        // A missing usepan, usefuzzy or useflash attribute makes GetNamedItem
                        // return null, so the read throws. A value other than true or false,
                        // ignoring case, throws FormatException.
                        UsePan = Convert.ToBoolean(configNode.Attributes.GetNamedItem("usepan").InnerText);
                        UseFuzzy = Convert.ToBoolean(configNode.Attributes.GetNamedItem("usefuzzy").InnerText);
                        UseFlash = Convert.ToBoolean(configNode.Attributes.GetNamedItem("useflash").InnerText);
                        LastLocatorId = FetchAttributeValue(configNode, "lastlocatorid");
                        string zoomScale = FetchAttributeValue(configNode, "zoomscale");
                        // Example: zoomscale "2500" gives 2500, and an empty or missing attribute
                        // gives 1250. A non-numeric value makes int.Parse throw.
                        ZoomScale = String.IsNullOrEmpty(zoomScale) ? CONFIG_DEFAULT_ZOOM : int.Parse(zoomScale);
                    }
                }
                else
                {
                    // When no file exists yet, these empty defaults let LocatorCombo and Save
                    // iterate Locators straight away; the flags stay false.
                    LastLocatorId = string.Empty;
                    Locators = new List<OnlineLocator>();
                    ZoomScale = CONFIG_DEFAULT_ZOOM;
                }
            }
            catch (Exception e)
            {
                UniformGazExtension.ShowError(e);
            }
        }

        /// <summary>
        /// Returns the attribute's text, or an empty string when the node or the attribute is
        /// missing. It returns null only if the lookup itself throws, after showing the error.
        /// </summary>
        private string FetchAttributeValue(XmlNode inNode, string inAttributeName)
        {
            string returnValue = null;
            try
            {
                if (inNode == null)
                {
                    returnValue = "";
                }
                else if (inNode.Attributes.GetNamedItem(inAttributeName) == null)
                {
                    returnValue = "";
                }
                else
                {
                    returnValue = inNode.Attributes.GetNamedItem(inAttributeName).InnerText;
                }
            }
            catch (Exception e)
            {
                UniformGazExtension.ShowError(e);
            }
            return returnValue;
        }
    }
}
