/*
 * Connects a GazOps driver or web service to the LocatorBase framework. Init casts the plug-in
 * configuration, builds a GazopsClient through GetGazOpsClient, reads the client's driver
 * capabilities and registers one target element for each of four operation types that the driver
 * reports as enabled. InstantiateTarget later turns those target IDs into target objects that all
 * share the one client held in _Gaz. Targets therefore get whatever _Gaz holds at the time they
 * are created, so Init has to have run first for them to receive a live client.
 */
using System;
using System.Collections.Generic;
using System.Xml;

using ZALLETIA.LocatorHub.Client;
using ZALLETIA.LocatorHub.Client.Configuration;
using ZALLETIA.LocatorHub.Kernal.Diagnostics;
using ZALLETIA.LocatorHub.Kernal.ParserMatchingMethod;
using ZALLETIA.LocatorHub.Kernal;

using ZALLETIA.GazOps.Framework.GazopsCore;
using ZALLETIA.GazOps.Desktop.StandardUI;

namespace ZALLETIA.LocatorHub.Locator.GazOps
{
    /// <summary>
    /// The attribute names GazOpsLocatorProperties as the properties type, and that is the type
    /// LocatorConfiguration is cast to in Init and InstantiateTarget.
    /// </summary>
    [LocatorPlugIn("GazOps Compatability Locator", "Provides a Locator which hooks onto a GazOps Driver or Web Service", typeof(GazOpsLocatorProperties))]
    public class GazOpsLocator : LocatorBase
    {
        /// <summary>
        /// This stays null until Init runs, and every target created afterwards receives this same
        /// instance.
        /// </summary>
        private GazopsClient _Gaz = null;

        /// <summary>
        /// Each of the three constructors only passes its form of configuration (an XML reader, a
        /// plug-in config or a properties object), the coordinate converter and the cache provider
        /// to the base; none of them sets _Gaz.
        /// </summary>
        public GazOpsLocator(XmlReader inLocatorConfiguration, ICoordinateConversion inCoordinateConvertionMechanism, ICacheProvider inCacheProvider)
            : base(inLocatorConfiguration, inCoordinateConvertionMechanism, inCacheProvider)
        {
        }

        public GazOpsLocator(PlugInSpecificConfig inLocatorConfiguration, ICoordinateConversion inCoordinateConvertionMechanism, ICacheProvider inCacheProvider)
            : base(inLocatorConfiguration, inCoordinateConvertionMechanism, inCacheProvider)
        {
        }

        public GazOpsLocator(PlugInProperties inLocatorConfiguration, ICoordinateConversion inCoordinateConvertionMechanism, ICacheProvider inCacheProvider)
            : base(inLocatorConfiguration, inCoordinateConvertionMechanism, inCacheProvider)
        {
        }

        protected override void Init()
        {
            // The cast throws InvalidCastException if the configuration is any other type.
            GazOpsLocatorProperties remoteLocatorDetails = (GazOpsLocatorProperties)LocatorConfiguration;

            //Instantiate the Gaz
            _Gaz = GetGazOpsClient(remoteLocatorDetails.GazOpsDriver.ConfigurationString);

            // This line is only reached if GetGazOpsClient returned a client, because that method
            // throws on every failure.
            System.Xml.XmlDocument driverCapabilities = _Gaz.DriverCapabilities();

            //Setup List of Supported Targets
            XmlNode capability;
            // The "//" XPath finds the first OPERATION element anywhere in the document with this
            // type. If no such element exists, the operation is skipped without error. For
            // example, <OPERATION type="postcode" aliasopname="Zip">true</OPERATION> registers
            // POSTCODE with "Zip" as both names, and without the attribute it registers POSTCODE
            // with "Postcode".
            if (driverCapabilities.SelectSingleNode("//OPERATION[@type='postcode']") != null)
            {
                // Convert.ToBoolean accepts only "true" or "false", so any other inner text throws
                // FormatException and Init fails.
                if (Convert.ToBoolean(driverCapabilities.SelectSingleNode("//OPERATION[@type='postcode']").InnerText))
                {
                    capability = driverCapabilities.SelectSingleNode("//OPERATION[@type='postcode']");

                    // When the alias attribute is present, its text is used for both the second
                    // and third constructor arguments.
                    if (capability.Attributes.GetNamedItem("aliasopname") != null)
                        base.SupportedTargetElements.Add(new TargetElementDefinition("POSTCODE", capability.Attributes.GetNamedItem("aliasopname").InnerText, capability.Attributes.GetNamedItem("aliasopname").InnerText));
                    else
                        base.SupportedTargetElements.Add(new TargetElementDefinition("POSTCODE", "Postcode", "Postcode"));
                }
            }

            // This block uses the same pattern as the postcode one and registers PLACENAME, with
            // "PlaceName" as the default names.
            if (driverCapabilities.SelectSingleNode("//OPERATION[@type='placename']") != null)
            {
                if (Convert.ToBoolean(driverCapabilities.SelectSingleNode("//OPERATION[@type='placename']").InnerText))
                {
                    capability = driverCapabilities.SelectSingleNode("//OPERATION[@type='placename']");

                    if (capability.Attributes.GetNamedItem("aliasopname") != null)
                        base.SupportedTargetElements.Add(new TargetElementDefinition("PLACENAME", capability.Attributes.GetNamedItem("aliasopname").InnerText, capability.Attributes.GetNamedItem("aliasopname").InnerText));
                    else
                        base.SupportedTargetElements.Add(new TargetElementDefinition("PLACENAME", "PlaceName", "PlaceName"));
                }
            }
            // This block uses the same pattern and registers STREET, with "Street" as the default
            // names.
            if (driverCapabilities.SelectSingleNode("//OPERATION[@type='street']") != null)
            {
                if (Convert.ToBoolean(driverCapabilities.SelectSingleNode("//OPERATION[@type='street']").InnerText))
                {
                    capability = driverCapabilities.SelectSingleNode("//OPERATION[@type='street']");

                    if (capability.Attributes.GetNamedItem("aliasopname") != null)
                        base.SupportedTargetElements.Add(new TargetElementDefinition("STREET", capability.Attributes.GetNamedItem("aliasopname").InnerText, capability.Attributes.GetNamedItem("aliasopname").InnerText));
                    else
                        base.SupportedTargetElements.Add(new TargetElementDefinition("STREET", "Street", "Street"));
                }
            }
            // This block uses the same pattern and registers ADDRESS, with "Address" as the
            // default names; elements are added in the order postcode, placename, street, address.
            if (driverCapabilities.SelectSingleNode("//OPERATION[@type='address']") != null)
            {
                if (Convert.ToBoolean(driverCapabilities.SelectSingleNode("//OPERATION[@type='address']").InnerText))
                {
                    capability = driverCapabilities.SelectSingleNode("//OPERATION[@type='address']");

                    if (capability.Attributes.GetNamedItem("aliasopname") != null)
                        base.SupportedTargetElements.Add(new TargetElementDefinition("ADDRESS", capability.Attributes.GetNamedItem("aliasopname").InnerText, capability.Attributes.GetNamedItem("aliasopname").InnerText));
                    else
                        base.SupportedTargetElements.Add(new TargetElementDefinition("ADDRESS", "Address", "Address"));
                }
            }
            //Set Coordinate System
            CoordinateSystem = 27700;
        }

        /// <summary>
        /// Gets a new GazOps Object (Either Local or Service-based)
        /// </summary>
        private GazopsClient GetGazOpsClient(string inConfiguration)
        {
            try
            {
                XmlDocument inConfigDoc = new XmlDocument();
                // Malformed XML makes LoadXml throw XmlException, which the catch below wraps.
                inConfigDoc.LoadXml(inConfiguration);

                CacheEngine cache = new GazOpsCacheWrapper(this.CacheProvider);

                //Extract relevant GazOps Driver Details
                XmlNode driverDetails = inConfigDoc.DocumentElement;

                // The flag is parsed with Convert.ToBoolean, so only "true" or "false" (any case,
                // surrounding spaces allowed) are accepted; any other text throws.
                if (Convert.ToBoolean(driverDetails.SelectSingleNode("LINKED_SERVICE").InnerText))
                {
                    //Service
                    return new GazopsClient(driverDetails.SelectSingleNode("SERVICE_URL").InnerText, driverDetails.SelectSingleNode("SERVICE_GAZ_ID").InnerText, driverDetails.SelectSingleNode("SERVICE_USERNAME").InnerText, driverDetails.SelectSingleNode("SERVICE_PASSWORD").InnerText);
                }
                else
                {
                    //Local - As this is only being used with the addresssearchoperator, we will use the simple desktop cache implementation rather than the WebService Cache Wrapper (the WS one uses Notifications for cache updates once OnLinked)
                    cache = new DesktopCacheEngine();

                    XmlDocument driverConfig = new XmlDocument();
                    // Reloading the CONFIG element's OuterXml gives the driver a separate document
                    // whose root is CONFIG itself. If CONFIG is missing, SelectSingleNode returns
                    // null and the resulting NullReferenceException is wrapped by the catch.
                    driverConfig.LoadXml(driverDetails.SelectSingleNode("CONFIG").OuterXml);

                    string assemblyFolder = "";
                    if (driverDetails.SelectSingleNode("ASSEMBLY_FOLDER") != null)
                    {
                        assemblyFolder = driverDetails.SelectSingleNode("ASSEMBLY_FOLDER").InnerText.Trim();
                    }
                    if (assemblyFolder == "")
                    {
                        // Element names here are relative XPath paths from the root element, so
                        // they match only its direct children. A missing ASSEMBLY_NAME or
                        // TYPE_NAME gives null and fails inside the try.
                        return new GazopsClient(driverDetails.SelectSingleNode("ASSEMBLY_NAME").InnerText, driverDetails.SelectSingleNode("TYPE_NAME").InnerText, driverConfig, cache);
                    }
                    else
                    {
                        // The folder is passed as the second argument, between the assembly name
                        // and the type name.
                        return new GazopsClient(driverDetails.SelectSingleNode("ASSEMBLY_NAME").InnerText, assemblyFolder, driverDetails.SelectSingleNode("TYPE_NAME").InnerText, driverConfig, cache);
                    }
                }
            }
            catch (Exception ex)
            {
                // Any failure here (malformed XML, a missing required element, a client
                // constructor error) is thrown on with its cause, so Init stops before it calls
                // DriverCapabilities.
                throw new Exception("Could not open the GazOps driver: " + ex.Message, ex);
            }
        }

        protected override TargetLogic InstantiateTarget(string inTargetID)
        {
            GazOpsLocatorProperties remoteLocatorDetails = (GazOpsLocatorProperties)LocatorConfiguration;
            
            // The cases use the same IDs that Init registers. The match is case-sensitive, so
            // "address" would fall through to the null return.
            switch (inTargetID)
            {
                case "ADDRESS":
                    return new DrillDownTarget(_Gaz);
                case "POSTCODE":
                    return new PostcodeTarget(_Gaz);
                case "STREET":
                    // Street and placename lookups share StreetPlaceTarget, and the boolean tells
                    // them apart: false here for STREET and true for PLACENAME.
                    return new StreetPlaceTarget(_Gaz,false);
                case "PLACENAME":
                    return new StreetPlaceTarget(_Gaz,true);
            }
            // Any ID other than the four above returns null instead of throwing.
            return null;
        }

        protected override DiagnosticTrace CreateNewDiagnosticTrace()
        {
            // Each call returns a new ParserDiagnosticTrace instead of a shared one.
            return new ParserDiagnosticTrace();
        }
    }
}
