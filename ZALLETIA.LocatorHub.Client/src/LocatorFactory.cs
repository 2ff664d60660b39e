using System;
using System.Collections.Generic;
using System.Configuration;
using System.Web.Services;
using System.Xml;
using System.Xml.Serialization;
using System.Diagnostics;
using ZALLETIA.LocatorHub.Client.Configuration;
using ZALLETIA.LocatorHub.Client.CacheEngine;

namespace ZALLETIA.LocatorHub.Client
{
    /// <summary>
    /// Simple Factory Method to create instance of either a Client or Server Implementation
    /// 
    /// This will look for a Configuration Section called LocatorList - ZALLETIA.LocatorHub.Kernal.Configuration.LocatorListConfigurationSection
    /// in this it expects to find at least one Locator Name that matches that passed in.
    /// e.g.  in app Config File:
    /// <LocatorList Name="Testing">
    ///     <Locators>
    ///       <Locator Name="DUMMY" AssemblyFolder="/DataManipulation" AssemblyName="ZALLETIA.LocatorHub.DataManipulation.dll" TypeName="ZALLETIA.LocatorHub.DataManipulation.DataProcessing" TypeOfConnection="ServerBased" Description="uses a location textfile for reference" StreetTextFile="*.txt">
    ///         <PlugInSpecificProperties>
    ///           <Property Name="DBName" Value="Na" />
    ///           <Property Name="StreetTableName" Value="ZALLETIA.Locator.Streets" />
    ///           <Property Name="PlaceSynonymTableName" Value="ZALLETIA.Locator.PlaceSynonym" />
    ///           <Property Name="PlaceTableName" Value="ZALLETIA.Locator.Places" />
    ///         </PlugInSpecificProperties>
    ///       </Locator>
    ///       <Locator Name="SQLite" AssemblyFolder="/DataManipulation" AssemblyName="ZALLETIA.LocatorHub.DataManipulation.dll" TypeName="ZALLETIA.LocatorHub.DataManipulation.DataProcessing" TypeOfConnection="ServerBased" Description="uses SQLite">
    ///         <PlugInSpecificProperties>
    ///           <Property Name="DBName" Value="Na" />
    ///           <Property Name="StreetTableName" Value="ZALLETIA.Locator.Streets" />
    ///           <Property Name="PlaceSynonymTableName" Value="ZALLETIA.Locator.PlaceSynonym" />
    ///           <Property Name="PlaceTableName" Value="ZALLETIA.Locator.Places" />
    ///         </PlugInSpecificProperties>
    ///       </Locator>
    ///       <Locator Name="HUB" TypeOfConnection="WebServiceConnect" Url="http://localhost/LocatorHub/ZALLETIA.Locator.server.svc"></Locator>
    ///     </Locators>
    /// </LocatorList>
    /// 
    /// then /// below shows how to create a Locator based on that configuration settings
    /// Locator theLocator = LocatorFactory.OpenLocator("DUMMY");
    /// </summary>
    public class LocatorFactory
    {
        /// <summary>
        /// All factory diagnostics share this one trace source name, so a single trace listener in
        /// configuration picks them up.
        /// </summary>
        private static TraceSource Log = new TraceSource("ZALLETIA.Locator.Trace");

        /// <summary>
        /// gets or sets whether the LocatorFacotry generates having https to the Url that the token should be sent to..
        /// </summary>
        public static bool AlwaysUseHttpsForGeneratedTokenUrl
        {
            get
            {
                return _AlwaysUseHttpsForGeneratedTokenUrl;
            }
            set
            {
                _AlwaysUseHttpsForGeneratedTokenUrl = value;
            }
        }
        /// <summary>
        /// Defaults to true, so generated token URLs use https unless a caller turns this off
        /// before opening a locator.
        /// </summary>
        private static bool _AlwaysUseHttpsForGeneratedTokenUrl = true;


        /// <summary>
        /// Gets what the Preferred Target is for a given locator ID
        /// </summary>
        /// <param name="inLocatorId"></param>
        /// <returns></returns>
        public static string LocatorPreferredTarget(string inLocatorId)
        {
            // Unlike OpenLocator(string), a missing section or locator here throws rather than
            // returning null, so callers must be ready for an exception.
            LocatorListConfigurationSection SectConfig = (LocatorListConfigurationSection)System.Configuration.ConfigurationManager.GetSection("LocatorList");
            if (SectConfig == null)
            {
                throw new Exception("Missing List Of Locators Configuration Settings");
            }

            LocatorConfig theConfig = SectConfig.Locators[inLocatorId];
            if (theConfig == null)
            {
                throw new Exception("Missing Locator Definition");
            }

            return theConfig.PreferredLocatorTarget;
        }

        /// <summary>
        /// Creates an instance of a Locator based on configruation settings, within Application Config file,
        /// and based on the specified inLocatorId string for a Locator Hub server, otherwise locally.
        /// e.g. Locator theLocator = LocatorFactory.OpenLocator("DUMMY");
        /// </summary>
        /// <param name="inLocatorId"></param>
        /// <returns></returns>
        public static Locator OpenLocator(string inLocatorId)
        {
            ICacheProvider theCacheEngine = null;
            ICoordinateConversion theCoordinateConversion = null;

            // A missing LocatorList section gives null rather than an exception, so callers must
            // check the result.
            LocatorListConfigurationSection SectConfig = (LocatorListConfigurationSection)System.Configuration.ConfigurationManager.GetSection("LocatorList");
            if (SectConfig == null)
            {
                return null;
            }

            // The lookup is by the key the collection uses; an unknown id also gives null instead
            // of throwing.
            LocatorConfig theConfig = SectConfig.Locators[inLocatorId];

            if (theConfig == null)
            {
                return null;
            }

            // lets deal with the caching first
            if (theConfig.TypeOfConnection == TypeOfLocatorConnection.DirectConnect)
            {
                CacheProviderConfigSection theCacheConfig = (CacheProviderConfigSection)System.Configuration.ConfigurationManager.GetSection("LocatorCacheProvider");
                if (theCacheConfig == null)
                {
                    throw new Exception("Missing Cache Provider Configuration Settings");
                }
                else
                {
                    theCacheEngine = OpenCacheProvider(theCacheConfig);
                }
            }

            // lets deal with the coordinate conversion next
            CoordinateConversionConfigSection theCoordinateConversionConfig = (CoordinateConversionConfigSection)System.Configuration.ConfigurationManager.GetSection("LocatorCoordinateConversionProvider");
            if (theCoordinateConversionConfig != null)
            {
                theCoordinateConversion = OpenCoordinateConversion(theCoordinateConversionConfig);
            }

            // now create the locator
            Locator theLocator = new Locator(theConfig, theCacheEngine, theCoordinateConversion);
            // This locator created the plug-ins itself, so it owns them and disposes them with
            // itself.
            theLocator._DisposeCacheProvider = true;
            theLocator._DisposeCoordinateProvider = true;
            return theLocator;
        }


        /// <summary>
        /// Creates a Locator instance that has been based on the provide configruation, if part of the configruation specified a server based.
        /// locator then the cache engine will not be used - and why would you ever want that anyway?  however engine provided anyway for uniformity
        /// and future expansion.  As no environmental checking takes place, we recommend this is used for server based scenarios only.
        /// e.g.           
        /// LocatorProperties p = new LocatorProperties();
        /// p.StreetTableName = "Streets4";
        /// p.DBConnection = "Server=localhost;Port=3306;Database=ZALLETIA;Uid=root;Pwd=&lt;password&gt;";
        /// // Create Locator Configuration
        /// LocatorConfig l = new LocatorConfig();
        /// l.LocatorId = "Local";
        /// l.TypeName = "ZALLETIA.LocatorHub.DataManipulation.ADODataProcessing";
        /// l.AssemblyFolder = @"/DataManipulation";
        /// l.AssemblyName = "ZALLETIA.LocatorHub.DataManipulation.dll";
        /// l.TypeOfConnection = TypeOfLocatorConnection.ClientBased;
        /// 
        /// // Create Cache Engine and Coordinate Conve
        /// ICacheProvider theCacheEng = LocatorFactory.OpenCacheProvider(AppSettings["CacheEngine"], p.PlugInInstanceType, p);
        /// ICoordinateConversion theCoordinateConversion = LocatorFactory.OpenCoordinateConversion(AppSettings["CoordinateConversion"], p.PlugInInstanceType, p);
        /// 
        /// 
        /// // OPEN LOCATOR  -- open locator for speed
        /// Locator theLocator = LocatorFactory.OpenLocator(l, theCacheEng, theCoordinateConversion);
        /// 
        /// </summary>
        /// <param name="inConfig"></param>
        /// <param name="inCacheEngine"></param>
        /// <param name="inCoordinateConversion"></param>
        /// <returns></returns>
        public static Locator OpenLocator(LocatorConfig inConfig, ICacheProvider inCacheEngine, ICoordinateConversion inCoordinateConversion)
        {
            // The caller supplied the cache and converter and keeps ownership, so the locator must
            // not dispose them.
            Locator theLocator = new Locator(inConfig, inCacheEngine, inCoordinateConversion);
            theLocator._DisposeCacheProvider = false;
            theLocator._DisposeCoordinateProvider = false;
            return theLocator;
        }

        /// <summary>
        /// Creates a Locator instance that has been based on the provide configruation, if part of the configruation specified a server based.
        /// locator then the cache engine will not be used - and why would you ever want that anyway?  however engine provided anyway for uniformity
        /// and future expansion.  As no environmental checking takes place, we recommend this is used for server based scenarios only.
        /// e.g.           
        /// LocatorProperties p = new LocatorProperties();
        /// p.StreetTableName = "Streets4";
        /// p.DBConnection = "Server=localhost;Port=3306;Database=ZALLETIA;Uid=root;Pwd=&lt;password&gt;";
        /// 
        /// // Create Cache Engine and Coordinate Conve
        /// ICacheProvider theCacheEng = LocatorFactory.OpenCacheProvider(AppSettings["CacheEngine"], p.PlugInInstanceType, p);
        /// ICoordinateConversion theCoordinateConversion = LocatorFactory.OpenCoordinateConversion(AppSettings["CoordinateConversion"], p.PlugInInstanceType, p);
        /// 
        /// // Create Locator Configuration as XmlNode - using the root of XmlDocument
        /// XmlNode theLocatorConfigNode = gettherootnode();
        /// 
        /// // OPEN LOCATOR  -- open locator for speed
        /// Locator theLocator = LocatorFactory.OpenLocator(l, theCacheEng, theCoordinateConversion);
        /// 
        /// </summary>
        /// <param name="inConfig"></param>
        /// <param name="inCacheEngine"></param>
        /// <param name="inCoordinateConversion"></param>
        /// <returns></returns>
        public static Locator OpenLocator(XmlNode inConfig, ICacheProvider inCacheEngine, ICoordinateConversion inCoordinateConversion)
        {
            LocatorConfig theLoc = new LocatorConfig();
            theLoc.LocatorId = FetchAttributeValue(inConfig, "LocatorId");
            theLoc.Name = FetchAttributeValue(inConfig, "Name");
            theLoc.AssemblyFolder = FetchAttributeValue(inConfig, "AssemblyFolder");
            theLoc.AssemblyName = FetchAttributeValue(inConfig, "AssemblyName");
            theLoc.Description = FetchAttributeValue(inConfig, "Description");
            theLoc.RemoteLocatorId = FetchAttributeValue(inConfig, "RemoteLocatorId");
            theLoc.TypeName = FetchAttributeValue(inConfig, "TypeName");
            // Enum.Parse throws when TypeOfConnection is absent, because a missing attribute reads
            // as an empty string and that does not name a member.
            theLoc.TypeOfConnection = (TypeOfLocatorConnection)Enum.Parse(typeof(TypeOfLocatorConnection), FetchAttributeValue(inConfig, "TypeOfConnection"));
            if (theLoc.TypeOfConnection == TypeOfLocatorConnection.WebServiceConnect)
            {
                // Convert.ToBoolean throws on an empty string, so a web service locator node must
                // carry UseWireCompression as well as Url.
                theLoc.UseWireCompression = Convert.ToBoolean(FetchAttributeValue(inConfig, "UseWireCompression"));
                theLoc.Url = FetchAttributeValue(inConfig, "Url");
            }
            // Properties are gathered first so that PlugInSpecificProperties is only created when
            // at least one Property child exists; with none it stays as the constructor left it.
            List<PlugInPropertyConfig> theProps = new List<PlugInPropertyConfig>();
            PlugInPropertyConfig theProp = null;
            foreach (XmlNode PropertyNode in inConfig.SelectNodes("PlugInSpecificProperties/Property"))
            {
                theProp = new PlugInPropertyConfig();
                theProp.Name = FetchAttributeValue(PropertyNode, "Name");
                theProp.Value = FetchAttributeValue(PropertyNode, "Value");
                theProps.Add(theProp);
            }

            if (theProps.Count > 0)
            {
                if (theLoc.PlugInSpecificProperties == null)
                {
                    theLoc.PlugInSpecificProperties = new PlugInSpecificConfig();
                }
                foreach (PlugInPropertyConfig p in theProps)
                {
                    theLoc.PlugInSpecificProperties.LocatorProperties.Add(p);
                }
            }
            // Delegates to the overload that leaves disposal of the cache and converter with the
            // caller.
            return LocatorFactory.OpenLocator(theLoc, inCacheEngine, inCoordinateConversion);
        }

        // locator plug-ins will be used via application configuration - alowing the user to configure how a given call should go against the multiple locators available.

        private static string FetchAttributeValue(XmlNode inNode, string inAttributeName)
        {
            if (inNode == null)
            {
                return "";
            }
            if (inNode.Attributes.GetNamedItem(inAttributeName) == null)
            {
                return "";
            }
            else
            {
                return inNode.Attributes.GetNamedItem(inAttributeName).InnerText;
            }
        }

        /// <summary>
        /// Creates an instance of a Locator based on the configuration as passed in (e.g. instanciated from configuration settings in the app config file)
        /// e.g.          
        /// LocatorListConfigurationSection theListOfLocators = (LocatorListConfigurationSection)ConfigurationManager.GetSection("LocatorList");
        /// Locator theLocator = LocatorFactory.OpenLocator(theListOfLocators.Locators["Testing"]);
        /// 
        /// </summary>
        /// <param name="inConfig">configuration of locator</param>
        /// <returns></returns>
        public static Locator OpenLocator(LocatorConfig inConfig, CacheProviderConfigSection inCache, CoordinateConversionConfigSection inCoordinate)
        {
            ICacheProvider theCacheEngine = null;
            ICoordinateConversion theCoordinateConversion = null;

            // The converter is opened before the cache, so a failure in the cache step happens
            // after the converter already exists.
            if (inCoordinate != null)
            {
                theCoordinateConversion = OpenCoordinateConversion(inCoordinate);
            }

            // lets deal with the caching first
            if (inConfig.TypeOfConnection == TypeOfLocatorConnection.DirectConnect)
            {
                // A server based locator needs the cache section here too, matching
                // OpenLocator(string).
                if (inCache == null)
                {
                    throw new Exception("Missing Cache Provider Configuration Settings");
                }
                theCacheEngine = OpenCacheProvider(inCache);
            }

            // now create the locator
            Locator theLocator = new Locator(inConfig, theCacheEngine, theCoordinateConversion);
            // Both plug-ins were created from the given sections, so this locator owns them and
            // disposes them.
            theLocator._DisposeCacheProvider = true;
            theLocator._DisposeCoordinateProvider = true;
            return theLocator;

        }

        /// <summary>
        /// Creates an Instance of a Remote Locator
        /// e.g. Locator theLocator = LocatorFactory.OpenLocator("HUB", "http://localhost/LocatorHub/ZALLETIA.Locator.Server.svc");
        /// </summary>
        /// <param name="inLocatorId">Locator Id of the REMOTE locator</param>
        /// <param name="inUrl">URL Of the Web Service</param>
        /// <param name="inUseWireCompression">Use Wire Compression or not</param>
        /// <returns></returns>
        public static Locator OpenLocator(string inLocatorId, string inUrl, bool inUseWireCompression)
        {
            // Remote locators take no cache; the id names the locator on the hub, not an entry in
            // local configuration.
            return new Locator(inUrl, inLocatorId, inUseWireCompression);
        }

        /// <summary>
        /// Creates an Instance of a Remote Locator with key properties applied such as coordinate conversion
        /// parameter.
        /// 
        /// e.g. Locator theLocator = LocatorFactory.OpenLocator("HUB", "http://localhost/LocatorHub/ZALLETIA.Locator.Server.svc");
        /// </summary>
        /// <param name="inLocatorId">Locator Id of the REMOTE locator</param>
        /// <param name="inUrl">URL Of the Web Service</param>
        /// <param name="inUseWireCompression">Use Wire Compression or not</param>
        /// <param name="inLocalCoordinateConversion">ICoordinateConversion plug-in</param>
        /// <returns></returns>
        public static Locator OpenLocator(string inLocatorId, string inUrl, bool inUseWireCompression, ICoordinateConversion inLocalCoordinateConversion)
        {
            return new Locator(inUrl, inLocatorId, inUseWireCompression, inLocalCoordinateConversion);
        }

        /// <summary>
        /// Creates an Instance of a Remote Locator with coordinate conversion and authentication support
        /// 
        /// If the authentication is tokenised it will force https when getting the token from the token generating server.
        /// </summary>
        /// <param name="inLocatorId">Locator Id of the REMOTE locator</param>
        /// <param name="inUrl">URL Of the Web Service</param>
        /// <param name="inUseWireCompression">Use Wire Compression or not</param>
        /// <param name="inLocalCoordinateConversion">ICoordinateConversion plug-in</param>
        /// <param name="inAuthenticationMode">AuthenticationMode for this web servuce</param>
        /// <param name="inUsername"></param>
        /// <param name="inPassword"></param>
        /// <returns></returns>
        public static Locator OpenLocator(string inLocatorId, string inUrl, bool inUseWireCompression, ICoordinateConversion inLocalCoordinateConversion, AuthenticationMode inAuthenticationMode, string inUsername, string inPassword)
        {
            // An empty token URL is passed on; what the locator does with it is decided in its
            // constructor.
            return new Locator(inUrl, inLocatorId, inUseWireCompression, inLocalCoordinateConversion, inUsername, inPassword, inAuthenticationMode, "");
        }

        /// <summary>
        /// Creates an Instance of a Remote Locator with coordinate conversion and authentication support
        /// 
        /// If the authentication is tokenised it will force https when getting the token from the token generating server.
        /// </summary>
        /// <param name="inLocatorId">Locator Id of the REMOTE locator</param>
        /// <param name="inUrl">URL Of the Web Service</param>
        /// <param name="inUseWireCompression">Use Wire Compression or not</param>
        /// <param name="inLocalCoordinateConversion">ICoordinateConversion plug-in</param>
        /// <param name="inAuthenticationMode">AuthenticationMode for this web servuce</param>
        /// <param name="inUsername"></param>
        /// <param name="inPassword"></param>
        /// <param name="inTokenUrl"></param>
        /// <returns></returns>
        public static Locator OpenLocator(string inLocatorId, string inUrl, bool inUseWireCompression, ICoordinateConversion inLocalCoordinateConversion, AuthenticationMode inAuthenticationMode, string inUsername, string inPassword, string inTokenUrl)
        {
            return new Locator(inUrl, inLocatorId, inUseWireCompression, inLocalCoordinateConversion, inUsername, inPassword, inAuthenticationMode, inTokenUrl);
        }

        /// <summary>
        /// Creates an instance of LocalLocator given the solely the plug-in type provided
        /// and the configuration for this plug-in (PlugInSpecificConfig).
        /// 
        /// Creates a new Locator every time its called by deserialising the PlugInSpecificConfig into its PlugInSpecificConfig class.
        /// 
        /// this may be slower - due to deserialisation - but significantly more flexible
        /// 
        /// </summary>
        /// <param name="inLocatorType"></param>
        /// <param name="inLocatorConfiguration"></param>
        /// <param name="inCacheEngine"></param>
        /// <param name="inCoordinateConversion"></param>
        /// <returns></returns>
        public static Locator OpenLocator(System.Type inLocatorType, PlugInSpecificConfig inLocatorConfiguration, ICacheProvider inCacheEngine, ICoordinateConversion inCoordinateConversion)
        {
            // first lets work out what to cast the LocatorPlugInConfiguration to, the LocatorPlugInConfiguration Name is
            // defined in the locator attribute
            Type LocatorPlugInConfigurationTypetoCast = GetCacheProviderPropertyTypeForLocator(inLocatorType);
            PlugInProperties theConfig = ConvertToPlugInProperties(LocatorPlugInConfigurationTypetoCast, inLocatorConfiguration);

            // iniate the locator plug-in using the configured settings...
            ILocator theUnderlyingLocator = (ILocator)System.Activator.CreateInstance(inLocatorType, new object[] { theConfig, inCoordinateConversion, inCacheEngine });
            Locator theLocator = new Locator(theUnderlyingLocator);
            // The cache and converter came from the caller, so the locator does not dispose them.
            theLocator._DisposeCacheProvider = false;
            theLocator._DisposeCoordinateProvider = false;
            return theLocator;
        }


        /// <summary>
        /// Creates an instance of LocalLocator given the solely the plug-in type provided
        /// and the configuration for this plug-in (PlugInSpecificConfig).
        /// 
        /// This function assumes you've already deserialised the Specific Configuration into 
        /// its relevant PlugInProperty class.
        /// 
        /// </summary>
        /// <param name="inLocatorType"></param>
        /// <param name="inLocatorProperties"></param>
        /// <param name="inCacheEngine"></param>
        /// <param name="inCoordinateConversion"></param>
        /// <returns></returns>
        public static Locator OpenLocator(System.Type inLocatorType, PlugInProperties inLocatorProperties, ICacheProvider inCacheEngine, ICoordinateConversion inCoordinateConversion)
        {
            // iniate the locator plug-in using the configured settings...
            ILocator theUnderlyingLocator = (ILocator)System.Activator.CreateInstance(inLocatorType, new object[] { inLocatorProperties, inCoordinateConversion, inCacheEngine });
            Locator theLocator = new Locator(theUnderlyingLocator);
            theLocator._DisposeCacheProvider = false;
            theLocator._DisposeCoordinateProvider = false;
            return theLocator;
        }


        /// <summary>
        /// Instantiates a Cache Provider based on configuration set in the applicagtion configuration file - where settings
        /// should be stored using the Configuration Section of type CacheProviderConfigSection.
        /// </summary>
        /// <param name="inConfig"></param>
        /// <returns></returns>
        public static ICacheProvider OpenCacheProvider(CacheProviderConfigSection inConfig)
        {
            // The two default choices ignore the assembly and type settings and any plug-in
            // properties.
            if (inConfig.TypeOfCache == ChoiceOfCacheProvider.DefaultForDesktopApp)
            {
                return new CacheEngine.DefaultDesktopCache();
            }
            else if (inConfig.TypeOfCache == ChoiceOfCacheProvider.DefaultForWebApp)
            { 
                return new CacheEngine.DefaultWebCache();
            }
            else
            {
                // custom cache
                TypeLoadDefinition theLoader = new TypeLoadDefinition(inConfig.AssemblyFolder, inConfig.AssemblyName, inConfig.TypeName);
                return (ICacheProvider)theLoader.InstantiateType(new object[] { ConvertToPlugInProperties(GetCacheProviderPropertyTypeForCacheEngine(theLoader), inConfig.PlugInSpecificProperties) });
            }
        }

        /// <summary>
        /// Instantiates a Cache Provider based on configuration set in the applicagtion configuration file - where settings
        /// should be stored using the Configuration section...
        /// 
        /// <LocatorCacheProvider>
        ///  <CacheProvider AccessType="Custom" PlugInName="ZALLETIA.LocatorHub.SQLiteCacheEngine.SQLiteCacheEngine" 
        ///          PlugInFilePath="\SQLiteCache" PlugInManifestedFileName="ZALLETIA.LocatorHub.SQLiteCacheEngine.dll">
        ///  </CacheProvider>
        ///  <PlugInProperties>
        ///      <Property Name="DBName" Value="nacache"></Property>
        ///    <Property Name="TableName" Value="search_cache"></Property>
        ///    <Property Name="Retries" Value="2"></Property>
        ///  </PlugInProperties>
        ///  </LocatorCacheProvider>
        /// 
        /// </summary>
        /// <param name="inConfig"></param>
        /// <returns></returns>
        public static ICacheProvider OpenCacheProvider(XmlNode inConfig)
        {
            List<PlugInPropertyConfig> theProps = new List<PlugInPropertyConfig>();
            PlugInPropertyConfig theProp = null;

            // TypeOfCache is never set from the XML, so the new section keeps its default value
            // and that decides which branch OpenCacheProvider takes.
            CacheProviderConfigSection theSect = new CacheProviderConfigSection();
            theSect.AssemblyFolder = FetchAttributeValue(inConfig, "AssemblyFolder");
            theSect.AssemblyName = FetchAttributeValue(inConfig, "AssemblyName");
            theSect.TypeName = FetchAttributeValue(inConfig, "TypeName");

            // Properties are read from PlugInSpecificProperties/Property, not from the
            // PlugInProperties element shown in the summary example.
            foreach (XmlNode PropertyNode in inConfig.SelectNodes("PlugInSpecificProperties/Property"))
            {
                theProp = new PlugInPropertyConfig();
                theProp.Name = FetchAttributeValue(PropertyNode, "Name");
                theProp.Value = FetchAttributeValue(PropertyNode, "Value");
                theProps.Add(theProp);
            }

            if (theProps.Count > 0)
            {
                if (theSect.PlugInSpecificProperties == null)
                {
                    theSect.PlugInSpecificProperties = new PlugInSpecificConfig();
                }
                foreach (PlugInPropertyConfig p in theProps)
                {
                    theSect.PlugInSpecificProperties.LocatorProperties.Add(p);
                }
            }
            return OpenCacheProvider(theSect);
        }

        /// <summary>
        /// Instantiates a Coordinate Conversion plug-in  based on configuration set in the applicagtion configuration file - where settings
        /// should be stored using the Configuration Section of type CacheProviderConfigSection.
        /// </summary>
        /// <param name="inConfig"></param>
        /// <returns></returns>
        public static ICoordinateConversion OpenCoordinateConversion(CoordinateConversionConfigSection inConfig)
        {
            // There is no default converter; the assembly and type settings must always name a
            // loadable plug-in.
            TypeLoadDefinition theLoader = new TypeLoadDefinition(inConfig.AssemblyFolder, inConfig.AssemblyName, inConfig.TypeName);
            return (ICoordinateConversion)theLoader.InstantiateType(new object[] { ConvertToPlugInProperties(GetCacheProviderPropertyTypeForCoordinateConversion(theLoader), inConfig.PlugInSpecificProperties) });

        }
        /// <summary>
        /// Instantiates a Coordinate Conversion provider based on configuration set in the applicagtion configuration file - where settings
        /// should be stored using the Configuration section...
        /// 
        /// <LocatorCacheProvider>
        ///  <CacheProvider AccessType="Custom" PlugInName="ZALLETIA.LocatorHub.SQLiteCacheEngine.SQLiteCacheEngine" 
        ///          PlugInFilePath="\SQLiteCache" PlugInManifestedFileName="ZALLETIA.LocatorHub.SQLiteCacheEngine.dll">
        ///  </CacheProvider>
        ///  <PlugInProperties>
        ///      <Property Name="DBName" Value="nacache"></Property>
        ///    <Property Name="TableName" Value="search_cache"></Property>
        ///    <Property Name="Retries" Value="2"></Property>
        ///  </PlugInProperties>
        ///  </LocatorCacheProvider>
        /// 
        /// </summary>
        /// <param name="inConfig"></param>
        /// <returns></returns>
        public static ICoordinateConversion OpenCoordinateConversion(XmlNode inConfig)
        {
            List<PlugInPropertyConfig> theProps = new List<PlugInPropertyConfig>();
            PlugInPropertyConfig theProp = null;

            CoordinateConversionConfigSection theSect = new CoordinateConversionConfigSection();
            theSect.AssemblyFolder = FetchAttributeValue(inConfig, "AssemblyFolder");
            theSect.AssemblyName = FetchAttributeValue(inConfig, "AssemblyName");
            theSect.TypeName = FetchAttributeValue(inConfig, "TypeName");

            // As with the cache, properties are read from PlugInSpecificProperties/Property
            // children only.
            foreach (XmlNode PropertyNode in inConfig.SelectNodes("PlugInSpecificProperties/Property"))
            {
                theProp = new PlugInPropertyConfig();
                theProp.Name = FetchAttributeValue(PropertyNode, "Name");
                theProp.Value = FetchAttributeValue(PropertyNode, "Value");
                theProps.Add(theProp);
            }

            if (theProps.Count > 0)
            {
                if (theSect.PlugInSpecificProperties == null)
                {
                    theSect.PlugInSpecificProperties = new PlugInSpecificConfig();
                }
                foreach (PlugInPropertyConfig p in theProps)
                {
                    theSect.PlugInSpecificProperties.LocatorProperties.Add(p);
                }
            }
            return OpenCoordinateConversion(theSect);
        }

        #region support functions

        /// <summary>
        /// A null type or null configuration gives null properties rather than an error; otherwise
        /// the property type needs a constructor taking a PlugInSpecificConfig.
        /// </summary>
        internal static PlugInProperties ConvertToPlugInProperties(Type inPlugInPropertiesType, PlugInSpecificConfig inProps)
        {
            if (inPlugInPropertiesType == null)
            {
                return null;
            }

            if (inProps == null)
            {
                return null;
            }
            return (PlugInProperties)System.Activator.CreateInstance(inPlugInPropertiesType, new object[] { inProps });
        }

        /// <summary>
        /// Here the properties come from XML, so the type must be serialisable by XmlSerializer
        /// with a public parameterless constructor.
        /// </summary>
        internal static PlugInProperties ConvertToPlugInProperties(Type inPlugInPropertiesType, XmlReader inProps)
        {
            if (inPlugInPropertiesType == null)
            {
                return null;
            }

            if (inProps == null)
            {
                return null;
            }

            XmlSerializer theSerialiser = new XmlSerializer(inPlugInPropertiesType);
            return (PlugInProperties)theSerialiser.Deserialize(inProps);

        }

        internal static Type GetCacheProviderPropertyTypeForCacheEngine(TypeLoadDefinition theloader)
        {
            Type t = theloader.BoundType;

            // Only the first matching attribute counts; null means the plug-in declares no
            // properties type.
            foreach (Attribute a in t.GetCustomAttributes(typeof(CacheEnginePlugInAttribute), true))
            {
                return ((CacheEnginePlugInAttribute)a).PlugInPropertyInstanceType;
            }

            return null;
        }

        internal static Type GetCacheProviderPropertyTypeForCoordinateConversion(TypeLoadDefinition theloader)
        {
            Type t = theloader.BoundType;

            foreach (Attribute a in t.GetCustomAttributes(typeof(CoordinateConversionPlugInAttribute), true))
            {
                return ((CoordinateConversionPlugInAttribute)a).PlugInPropertyInstanceType;
            }

            return null;
        }

        internal static Type GetCacheProviderPropertyTypeForLocator(Type t)
        {
            // Looks at the locator type itself, since no loader is involved.
            foreach (Attribute a in t.GetCustomAttributes(typeof(LocatorPlugInAttribute), true))
            {
                return ((LocatorPlugInAttribute)a).PlugInPropertyInstanceType;
            }

            return null;
        }
        #endregion

        /// <summary>
        /// Provides access to local plug-ins in the provided search folder that are Locator Plug-In Types (e.g. ILocator),
        /// optionally only those that are IMergeableLocator - helper function to display local plug-ins...
        /// </summary>
        /// <returns></returns>
        public static PlugInDefinition[] FindLocalLocatorPlugIns(string inSearchFolder, bool OnlyMergeable)
        {
            List<PlugInDefinition> theResults = new List<PlugInDefinition>();

            // lets look through DLLs that just exist in this folder (no security issues)
            string ProgFiles = Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles);

            // A missing folder gives an empty array rather than an error.
            if (System.IO.Directory.Exists(inSearchFolder))
            {
                System.Reflection.Assembly theAssembly;
                object[] Atts;
                PlugInDefinition theDef;
                LocatorPlugInAttribute PlugIn;
                // Only DLLs one level below the search folder are checked; files directly in it
                // are not.
                foreach (string theSubDir in System.IO.Directory.GetDirectories(inSearchFolder))
                {
                    foreach (string theDLL in System.IO.Directory.GetFiles(theSubDir, "*.dll"))
                    {
                        // no point trying to load odd files
                        string DLLName = System.IO.Path.GetFileName(theDLL).Trim().ToUpper();
                        switch (DLLName)
                        {
                            // These known support assemblies are skipped and never loaded.
                            case "SYSTEM.DATA.SQLITE.DLL":
                            case "ZLIB1.DLL":
                            case "ZALLETIA.LOCATORHUB.CLIENT.DLL":
                            case "ZALLETIA.LOCATOR.KERNAL.DLL":
                            case "ZALLETIA.LOCATORHUB.DATAMANIPULATION.DLL":
                                // no point - it wont be a plug in - but its possible it will cause an error
                                break;
                            default:
                                try
                                {
                                    // LoadFrom keeps every loaded assembly in the process, even
                                    // ones with no plug-in type.
                                    theAssembly = System.Reflection.Assembly.LoadFrom(theDLL);
                                    foreach (Type T in theAssembly.GetTypes())
                                    {
                                        Atts = T.GetCustomAttributes(typeof(LocatorPlugInAttribute), true);
                                        // A type counts only when it carries exactly one
                                        // LocatorPlugInAttribute.
                                        if (Atts != null && Atts.Length == 1)
                                        {
                                            theDef = null;
                                            PlugIn = null;
                                            theDef = null;

                                            // In mergeable mode a type is listed only if it
                                            // implements IMergeableLocator directly or through
                                            // inheritance.
                                            if (OnlyMergeable)
                                            {
                                                Type[] inter = T.GetInterfaces();
                                                if (inter != null && inter.Length > 0)
                                                {
                                                    List<Type> theList = new List<Type>();
                                                    theList.AddRange(inter);
                                                    if (theList.Contains(typeof(IMergeableLocator)))
                                                    {
                                                        PlugIn = (LocatorPlugInAttribute)Atts[0];
                                                        theDef = new PlugInDefinition(PlugIn.Name, PlugIn.Description, PlugIn.PlugInPropertyInstanceType, T, theSubDir, System.IO.Path.GetFileName(theDLL), theAssembly.GetName().Version.ToString());
                                                    }
                                                }
                                            }
                                            else
                                            {
                                                PlugIn = (LocatorPlugInAttribute)Atts[0];
                                                theDef = new PlugInDefinition(PlugIn.Name, PlugIn.Description, PlugIn.PlugInPropertyInstanceType, T, theSubDir, System.IO.Path.GetFileName(theDLL), theAssembly.GetName().Version.ToString());
                                            }
                                            if (theDef != null)
                                            {
                                                theResults.Add(theDef);
                                            }
                                        }
                                    }
                                }
                                catch (Exception)
                                {
                                    //ignore it
                                }
                                break;

                        }

                    }
                }
            }
            return theResults.ToArray();
        }

        /// <summary>
        /// Provides access to local plug-ins in the Standard Search Location that are Locator Plug-In Types (e.g. ILocator)
        /// - helper function to display local plug-ins...
        /// </summary>
        /// <returns></returns>
        public static PlugInDefinition[] FindLocalLocatorPlugIns()
        {

            // The standard location is versioned by this assembly's version, so plug-ins installed
            // for another version are not found.
            string theDLLpath = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles),
                 "ZALLETIA\\Locator4\\PlugIns\\" + System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString());

            return FindLocalLocatorPlugIns(theDLLpath, false);
        }

        public static RemoteLocator[] FindRemoteLocatorPlugIns(string inUrl)
        {
            // Contacts the hub at the given URL to list its locators; failures come from the hub
            // call.
            HubInformation theLocator = new HubInformation(inUrl);
            return theLocator.ListLocators();
        }

        /// <summary>
        /// Provides access to local plug-ins in the Standard Search Location that are Locator Plug-
        /// In Types (e.g. ILocator) - helper function to display local plug-ins...
        /// </summary>
        /// <returns></returns>
        public static PlugInDefinition[] FindLocalLocatorPlugIns(bool inOnlyMergeable)
        {

            string theDLLpath = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles),
                "ZALLETIA\\Locator4\\PlugIns\\" + System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString());

            return FindLocalLocatorPlugIns(theDLLpath, inOnlyMergeable);
        }

        /// <summary>
        /// Gets an array of local Coordinate Conversion plug-ins from the provided search folder
        /// returns empty array if can't find it or on error
        /// </summary>
        /// <param name="inSearchFolder"></param>
        /// <returns></returns>
        public static PlugInDefinition[] FindCoordinateConversionPlugIns(string inSearchFolder)
        {
            List<PlugInDefinition> theResults = new List<PlugInDefinition>();

            // lets look through DLLs that just exist in this folder (no security issues)
            string ProgFiles = Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles);

            if (System.IO.Directory.Exists(inSearchFolder))
            {
                System.Reflection.Assembly theAssembly;
                object[] Atts;
                CoordinateConversionPlugInAttribute PlugIn;
                PlugInDefinition theDef;
                foreach (string theSubDir in System.IO.Directory.GetDirectories(inSearchFolder))
                {
                    foreach (string theDLL in System.IO.Directory.GetFiles(theSubDir, "*.dll"))
                    {
                        // no point trying to load odd files
                        string DLLName = System.IO.Path.GetFileName(theDLL).Trim().ToUpper();
                        switch (DLLName)
                        {
                            case "SYSTEM.DATA.SQLITE.DLL":
                            case "ZLIB1.DLL":
                            case "ZALLETIA.LOCATORHUB.CLIENT.DLL":
                            case "ZALLETIA.LOCATOR.KERNAL.DLL":
                            case "ZALLETIA.LOCATORHUB.DATAMANIPULATION.DLL":
                                // no point - it wont be a plug in - but its possible it will cause an error
                                break;
                            default:
                                try
                                {
                                    theAssembly = System.Reflection.Assembly.LoadFrom(theDLL);
                                    foreach (Type T in theAssembly.GetTypes())
                                    {
                                        Atts = T.GetCustomAttributes(typeof(CoordinateConversionPlugInAttribute), true);
                                        // Only types with exactly one
                                        // CoordinateConversionPlugInAttribute are listed.
                                        if (Atts != null && Atts.Length == 1)
                                        {
                                            PlugIn = (CoordinateConversionPlugInAttribute)Atts[0];
                                            theDef = new PlugInDefinition(PlugIn.Name, PlugIn.Description, PlugIn.PlugInPropertyInstanceType, T, theSubDir, System.IO.Path.GetFileName(theDLL), theAssembly.GetName().Version.ToString());
                                            theResults.Add(theDef);
                                        }
                                    }
                                }
                                catch (Exception)
                                {
                                    //ignore it
                                }
                                break;

                        }

                    }
                }
            }
            return theResults.ToArray();

        }

        /// <summary>
        /// Gets an array of local Coordinate Conversion plug-ins in the Standard Search Location, the
        /// returns empty array if can't find it or on error
        /// </summary>
        /// <returns></returns>
        public static PlugInDefinition[] FindCoordinateConversionPlugIns()
        {

            string theDLLpath = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles),
                "ZALLETIA\\Locator4\\PlugIns\\" + System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString());

            return FindCoordinateConversionPlugIns(theDLLpath);
        }

       

        /// <summary>
        /// Gets an array of local Cache Engine plug-ins from the provided search folder
        /// returns empty array if can't find it or on error
        /// </summary>
        /// <param name="inSearchFolder"></param>
        /// <returns></returns>
        public static PlugInDefinition[] FindCacheProviderPlugIns(string inSearchFolder)
        {
            List<PlugInDefinition> theResults = new List<PlugInDefinition>();

            // lets look through DLLs that just exist in this folder (no security issues)
            string ProgFiles = Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles);

            if (System.IO.Directory.Exists(inSearchFolder))
            {
                System.Reflection.Assembly theAssembly;
                object[] Atts;
                CacheEnginePlugInAttribute theEngine;
                PlugInDefinition theDef;
                foreach (string theSubDir in System.IO.Directory.GetDirectories(inSearchFolder))
                {
                    foreach (string theDLL in System.IO.Directory.GetFiles(theSubDir, "*.dll"))
                    {
                        // no point trying to load odd files
                        string DLLName = System.IO.Path.GetFileName(theDLL).Trim().ToUpper();
                        switch (DLLName)
                        {
                            case "SYSTEM.DATA.SQLITE.DLL":
                            case "ZLIB1.DLL":
                            case "ZALLETIA.LOCATORHUB.CLIENT.DLL":
                            case "ZALLETIA.LOCATOR.KERNAL.DLL":
                            case "ZALLETIA.LOCATORHUB.DATAMANIPULATION.DLL":
                                // no point - it wont be a plug in - but its possible it will cause an error
                                break;
                            default:
                                try
                                {
                                    theAssembly = System.Reflection.Assembly.LoadFrom(theDLL);
                                    foreach (Type T in theAssembly.GetTypes())
                                    {
                                        Atts = T.GetCustomAttributes(typeof(CacheEnginePlugInAttribute), true);
                                        // Only types with exactly one CacheEnginePlugInAttribute
                                        // are listed.
                                        if (Atts != null && Atts.Length == 1)
                                        {
                                            theEngine = (CacheEnginePlugInAttribute)Atts[0];
                                            theDef = new PlugInDefinition(theEngine.Name, theEngine.Description, theEngine.PlugInPropertyInstanceType, T, theSubDir, System.IO.Path.GetFileName(theDLL), theAssembly.GetName().Version.ToString());
                                            theResults.Add(theDef);
                                        }
                                    }
                                }
                                catch (Exception)
                                {
                                    //ignore it
                                }
                                break;

                        }

                    }
                }
            }
            return theResults.ToArray();

        }

        /// <summary>
        /// Gets an array of local Cache Engine  plug-ins in the Standard Search Location, the
        /// returns empty array if can't find it or on error
        /// </summary>
        /// <returns></returns>
        public static PlugInDefinition[] FindCacheProviderPlugIns()
        {

            // Uses the same versioned shared folder as the locator and converter searches.
            string theDLLpath = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles),
                "ZALLETIA\\Locator4\\PlugIns\\" + System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString());

            return FindCacheProviderPlugIns(theDLLpath);
        }
    }
}
