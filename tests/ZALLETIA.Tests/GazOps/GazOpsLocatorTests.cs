/*
 * Runs the GazOps locator end to end the way a client does: each test builds a LocatorConfig whose
 * GazOpsDriver plug-in property holds gazetteer XML, either a local driver assembly or a linked
 * service with a user name and password. It then opens a Locator with a DefaultDesktopCache and
 * calls Match, Geocode, Rectify, FetchRecord and Capabilities on the four targets. Pick-list tests
 * pass a picked RecordId and the earlier CacheIdentifier back into Match, so the later call
 * depends on the earlier one filling the cache. Service tests change the running service's
 * subscription or tokens between calls, inside an AppDomain of their own.
 */
using System;
using System.ComponentModel;
using System.Drawing.Design;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml.Serialization;
using GazOpsStubs;
using Xunit;
using ZALLETIA.LocatorHub.Client;
using ZALLETIA.LocatorHub.Client.CacheEngine;
using ZALLETIA.LocatorHub.Client.Configuration;
using ZALLETIA.LocatorHub.Locator.GazOps;

namespace ZALLETIA.Tests.GazOps
{
    /// <summary>
    /// The GazOps locator (006) as a locator's user runs it: opened through LocatorFactory with a
    /// desktop cache, over the local gazetteer driver stand-in or the gazetteer service stand-in.
    /// </summary>
    public class GazOpsLocatorTests
    {
        /// <summary>
        /// The folder the test assembly runs from. It is used both as the plug-in's AssemblyFolder
        /// and as the local driver's ASSEMBLY_FOLDER, so the locator DLL and the driver DLL are
        /// loaded from beside the tests.
        /// </summary>
        static string Here { get { return AppDomain.CurrentDomain.BaseDirectory; } }

        /// <summary>
        /// Driver XML for a gazetteer that is not linked: LINKED_SERVICE FALSE makes the locator
        /// load TYPE_NAME from ASSEMBLY_NAME in ASSEMBLY_FOLDER. The empty CONFIG element is the
        /// exact text the decimal-comma test replaces with a DATA_FILE group, so its spelling must
        /// stay as it is.
        /// </summary>
        static string Local
        {
            get
            {
                return "<GAZETTEER><GAZ_NAME>ZX Local Gazetteer</GAZ_NAME><ASSEMBLY_NAME>GazOpsLocalDriver.dll</ASSEMBLY_NAME><ASSEMBLY_FOLDER>" + Here
                    + "</ASSEMBLY_FOLDER><TYPE_NAME>GazOpsStubs.LocalGazetteerEngine</TYPE_NAME><CONFIG/><LINKED_SERVICE>FALSE</LINKED_SERVICE></GAZETTEER>";
            }
        }

        /// <summary>
        /// Driver XML for a linked gazetteer: the running service's Url, its address gazetteer id
        /// and the given credentials are concatenated in as plain text. The tests vary only the
        /// user and password to get the service's not subscribed, insufficient clicks and security
        /// token answers.
        /// </summary>
        static string Service(GazopsServiceStub service, string user, string password)
        {
            return "<GAZETTEER><LINKED_SERVICE>TRUE</LINKED_SERVICE><SERVICE_URL>" + service.Url + "</SERVICE_URL><SERVICE_GAZ_ID>" + GazopsServiceStub.AddressGazetteer
                + "</SERVICE_GAZ_ID><SERVICE_USERNAME>" + user + "</SERVICE_USERNAME><SERVICE_PASSWORD>" + password + "</SERVICE_PASSWORD></GAZETTEER>";
        }

        /// <summary>
        /// Makes a direct-connect config that loads GazOpsLocator from Here. The driver XML travels
        /// as the single plug-in property named GazOpsDriver, which is also the name the configure
        /// test looks up through TypeDescriptor.
        /// </summary>
        static LocatorConfig Config(string driver)
        {
            LocatorConfig config = new LocatorConfig();
            config.LocatorId = "GAZOPS";
            config.TypeOfConnection = TypeOfLocatorConnection.DirectConnect;
            config.AssemblyFolder = Here;
            config.AssemblyName = "ZALLETIA.LocatorHub.Locator.GazOps.dll";
            config.TypeName = "ZALLETIA.LocatorHub.Locator.GazOps.GazOpsLocator";
            PlugInPropertyConfig property = new PlugInPropertyConfig();
            property.Name = "GazOpsDriver";
            property.Value = driver;
            config.PlugInSpecificProperties.LocatorProperties.Add(property);
            return config;
        }

        /// <summary>
        /// Each locator gets a new DefaultDesktopCache, so a cache identifier returned by one
        /// locator is unknown to another; the last argument is passed as null.
        /// </summary>
        static Locator Open(string driver)
        {
            return LocatorFactory.OpenLocator(Config(driver), new DefaultDesktopCache(), null);
        }

        /// <summary>
        /// Joins X and Y with a comma using default formatting, so the expected strings such as
        /// 452130,318410 hold only for whole-number coordinates.
        /// </summary>
        static string At(Point p) { return p.X + "," + p.Y; }

        /// <summary>
        /// Every Match here passes false and -1 in the same places. An empty picked and cacheId
        /// start a fresh search, while a RecordId string together with an earlier CacheIdentifier
        /// resolves an item of that cached pick list.
        /// </summary>
        static MatchResult Match(Locator locator, string target, string query, string picked = "", string cacheId = "")
        {
            return locator.Match(target, query, false, picked, -1, cacheId);
        }

        /// <summary>
        /// Returns the RecordId of the first item whose Description equals the text exactly. First
        /// throws when no item matches, so a changed description fails the test here, not at the
        /// following Match.
        /// </summary>
        static int Pick(MatchResult list, string description)
        {
            return list.PickListItems.Cast<PickItem>().First(p => p.Description == description).RecordId;
        }

        /// <summary>
        /// Reads one field of the record that Rectify matched.
        /// </summary>
        static object Field(RectifyResult r, string name) { return r.MatchedRecord.GetValue(name); }

        [Fact]
        public void CapabilitiesListTheFourTargetsInBritishNationalGrid()
        {
            using (Locator locator = Open(Local))
            {
                LocatorCapabilities c = locator.Capabilities();
                Assert.Equal(CapabilitiesResultCodes.CapabilitiesListed, c.TypeOfResult);
                Assert.Equal(27700, c.CoordinateSystem);
                // Sequences are compared element by element, so the targets must come back in
                // exactly this order.
                Assert.Equal(new[] { "POSTCODE", "PLACENAME", "STREET", "ADDRESS" }, c.TargetElements.Select(t => t.TargetElementIdentity));
            }
        }

        [Fact]
        public void APostcodeIsMatchedGeocodedRectifiedAndFetchedByEitherId()
        {
            using (Locator locator = Open(Local))
            {
                // ZX1 1AA is a single record, so Match returns SingleMatch together with its
                // LOCATOR_POINT and TOWN fields.
                MatchResult m = Match(locator, "POSTCODE", "ZX1 1AA");
                Assert.Equal(MatchResultCodes.SingleMatch, m.TypeOfResult);
                Assert.Equal("452130,318410", At((Point)m.MatchedRecord.GetValue("LOCATOR_POINT")));
                Assert.Equal("Ormbury", m.MatchedRecord.GetValue("TOWN"));
                Assert.Equal("452130,318410", At(locator.Geocode("POSTCODE", "ZX1 1AA", false, -1).GeocodedLocation));
                Assert.Equal("ZX1 1AA", Field(locator.Rectify("POSTCODE", "ZX1 1AA", false, -1), "LOCATOR_ID"));
                // The same postcode text is accepted as both a LocatorId and a LocatorFamilyId;
                // Rectify above returns the postcode itself as LOCATOR_ID.
                foreach (RecordIdentifierType id in new[] { RecordIdentifierType.LocatorId, RecordIdentifierType.LocatorFamilyId })
                    Assert.Equal(FetchRecordResultCodes.SingleRecord, locator.FetchRecord("POSTCODE", "ZX2 4FA", id, -1).TypeOfResult);
            }
        }

        [Fact]
        public void AStreetPickListIsKeptInTheCacheAndThePickedStreetMatchedWithItsCacheId()
        {
            using (Locator locator = Open(Local))
            {
                // The first Match only lists the High Street entries. Passing the chosen item's
                // RecordId with this list's CacheIdentifier makes the second Match resolve the
                // pick from the cache, which yields S01.
                MatchResult list = Match(locator, "STREET", "High Street");
                Assert.Equal(MatchResultCodes.PickList, list.TypeOfResult);
                MatchResult picked = Match(locator, "STREET", "High Street", Pick(list, "High Street, Ormbury").ToString(), list.CacheIdentifier);
                Assert.Equal(MatchResultCodes.SingleMatch, picked.TypeOfResult);
                Assert.Equal("S01", picked.MatchedRecord.GetValue("LOCATOR_ID"));

                // Mill Road is unique, so Rectify succeeds; Rectify of High Street, which has
                // several entries, gives NoMatchNoResult in a later test.
                Assert.Equal("Mill Road, Ormbury", Field(locator.Rectify("STREET", "Mill Road", false, -1), "LOCATOR_DESCRIPTION"));
                // FetchRecord returns its record in TableData, with a Point in the LOCATOR_POINT
                // column of the first row.
                Assert.Equal("451780,318080", At((Point)locator.FetchRecord("STREET", "S03", RecordIdentifierType.LocatorId, -1).TableData.Rows[0]["LOCATOR_POINT"]));
                Assert.Equal(FetchRecordResultCodes.SingleRecord, locator.FetchRecord("STREET", "S03", RecordIdentifierType.LocatorFamilyId, -1).TypeOfResult);
            }
        }

        [Fact]
        public void APlaceIsMatchedAndGeocoded()
        {
            using (Locator locator = Open(Local))
            {
                // A place name matches straight to one record, here with family id P005.
                Assert.Equal("P005", Match(locator, "PLACENAME", "Wrenham").MatchedRecord.GetValue("LOCATOR_FAMILY_ID"));
                GeocodeResult g = locator.Geocode("PLACENAME", "Wrenham", false, -1);
                Assert.Equal(GeoCodeResultCodes.GeocodeSuccessful, g.TypeOfResult);
                Assert.Equal("456200,316100", At(g.GeocodedLocation));
            }

            // A data set with a decimal coordinate, read where the culture writes a decimal comma
            string data = Path.Combine(Path.GetTempPath(), "decimal-gazetteer.xml");
            // The single PLACE row has fractional e and n values. Under de-DE the dot is not the
            // decimal separator, so the asserts on 456200.5 and 316100.25 pass only if the driver
            // reads these numbers independently of the thread culture.
            File.WriteAllText(data, "<GAZETTEER_DATA><PLACE id=\"P1\" name=\"Wrenham\" type=\"Village\" population=\"1\" e=\"456200.5\" n=\"316100.25\" minx=\"456000\" miny=\"316000\" maxx=\"456400\" maxy=\"316200\"/></GAZETTEER_DATA>");
            // The old culture is saved and then restored in finally, so a failed assert cannot
            // leave de-DE on the thread for later tests.
            var culture = System.Threading.Thread.CurrentThread.CurrentCulture;
            System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("de-DE");
            try
            {
                // Swaps the empty CONFIG for a DATA property group that names the temporary file,
                // which points the driver at that data.
                using (Locator locator = Open(Local.Replace("<CONFIG/>", "<CONFIG><PROPERTY_GROUP name=\"DATA\"><PROPERTY name=\"DATA_FILE\">" + data + "</PROPERTY></PROPERTY_GROUP></CONFIG>")))
                {
                    Point at = locator.Geocode("PLACENAME", "Wrenham", false, -1).GeocodedLocation;
                    Assert.Equal(456200.5, at.X);
                    Assert.Equal(316100.25, at.Y);
                }
            }
            finally
            {
                System.Threading.Thread.CurrentThread.CurrentCulture = culture;
            }
        }

        [Fact]
        public void AnAddressIsDrilledDownToThroughItsPickListsGeocodedRectifiedAndFetchedByEitherId()
        {
            using (Locator locator = Open(Local))
            {
                // Station Road is in more than one town, so the first list is of towns and every
                // item HasChildren.
                MatchResult towns = Match(locator, "ADDRESS", "Station Road");
                Assert.Equal(MatchResultCodes.PickList, towns.TypeOfResult);
                Assert.True(towns.PickListItems.Cast<PickItem>().All(p => p.HasChildren));
                // Picking Ormbury with the towns list's id returns a second list, of houses. Each
                // pick must carry the CacheIdentifier of the list it was taken from.
                MatchResult houses = Match(locator, "ADDRESS", "Station Road", Pick(towns, "Ormbury").ToString(), towns.CacheIdentifier);
                Assert.Equal(MatchResultCodes.PickList, houses.TypeOfResult);
                // The house is picked with the houses list's own CacheIdentifier, which ends the
                // drill-down at one record, A016.
                MatchResult house = Match(locator, "ADDRESS", "Station Road", Pick(houses, "Station House, Station Road, Ormbury, ZX1 1EA").ToString(), houses.CacheIdentifier);
                Assert.Equal(MatchResultCodes.SingleMatch, house.TypeOfResult);
                Assert.Equal("A016", house.MatchedRecord.GetValue("LOCATOR_ID"));

                // A full address resolves straight to one record. The two fetches that follow show
                // the ids map to each other: family id 100001 gives LOCATOR_ID A001, and A001
                // gives family id 100001.
                Assert.Equal("452110,318410", At(locator.Geocode("ADDRESS", "1 High Street Ormbury", false, -1).GeocodedLocation));
                Assert.Equal("100001", Field(locator.Rectify("ADDRESS", "1 High Street Ormbury", false, -1), "LOCATOR_FAMILY_ID"));
                Assert.Equal("A001", locator.FetchRecord("ADDRESS", "100001", RecordIdentifierType.LocatorFamilyId, -1).TableData.Rows[0]["LOCATOR_ID"]);
                Assert.Equal("100001", locator.FetchRecord("ADDRESS", "A001", RecordIdentifierType.LocatorId, -1).TableData.Rows[0]["LOCATOR_FAMILY_ID"]);
            }
        }

        /// <summary>
        /// Under Mono a SOAP client proxy made in the tests' AppDomain stops ConfigurationManager
        /// reading the tests' app.config, so the service tests run in an AppDomain of their own.
        /// </summary>
        static void InOwnDomain(CrossAppDomainDelegate test)
        {
            // The new domain copies this domain's SetupInformation, so it has the same base
            // directory and config file.
            AppDomain domain = AppDomain.CreateDomain("GazOps service", null, AppDomain.CurrentDomain.SetupInformation);
            // The test runs wrapped in Failing. The domain is unloaded in finally even when the
            // test throws.
            try { domain.DoCallBack(new Failing { Test = test }.Run); }
            finally { AppDomain.Unload(domain); }
        }

        /// <summary>Brings a failure back across the AppDomain as text (xunit's exceptions do not cross).</summary>
        [Serializable]
        internal class Failing
        {
            /// <summary>
            /// The test body to run in the other domain. A static method is used, so the delegate
            /// has no target object that would also have to cross.
            /// </summary>
            public CrossAppDomainDelegate Test;
            public void Run()
            {
                // e.ToString() includes the original type, message and stack trace, so the
                // rethrown plain Exception still says which assert failed and where.
                try { Test(); }
                catch (Exception e) { throw new Exception(e.ToString()); }
            }
        }

        [Fact]
        public void TheServiceSignsInAnswersUnpaidAsACustomMessageAndSearchesOnceSubscribedAndAfterItsTokenEnds()
        {
            InOwnDomain(SignsInAnswersUnpaidAndSearchesOnceSubscribed);
        }

        static void SignsInAnswersUnpaidAndSearchesOnceSubscribed()
        {
            using (GazopsServiceStub service = GazopsServiceStub.Start())
            using (Locator locator = Open(Service(service, "surveyor", "ordnance")))
            {
                // Before any subscription the service refuses this account. The locator reports
                // that as CustomMessage carrying the service's text, not as an exception.
                MatchResult unpaid = Match(locator, "POSTCODE", "ZX1 1AA");
                Assert.Equal(MatchResultCodes.CustomMessage, unpaid.TypeOfResult);
                Assert.Equal("Not Subscribed", unpaid.CustomMessage);

                // Once the address gazetteer is subscribed, the same query matches.
                service.SetSubscription(GazopsServiceStub.AddressGazetteer);
                Assert.Equal(MatchResultCodes.SingleMatch, Match(locator, "POSTCODE", "ZX1 1AA").TypeOfResult);
                // After the tokens end, the address match and geocode below still succeed, so the
                // locator has to obtain a new token by signing in again.
                service.ExpireTokens();
                Assert.Equal(MatchResultCodes.PickList, Match(locator, "ADDRESS", "Station Road").TypeOfResult);
                Assert.Equal("452110,318410", At(locator.Geocode("ADDRESS", "1 High Street Ormbury", false, -1).GeocodedLocation));
            }
        }

        [Fact]
        public void TheDriverPropertyIsEditedInTheConfigureDialogAndWrittenBackAsConfiguration()
        {
            LocalGazetteerPublisher.Deploy();
            GazOpsLocatorProperties properties = new GazOpsLocatorProperties(Config(Local).PlugInSpecificProperties);
            PropertyDescriptor driver = TypeDescriptor.GetProperties(properties)["GazOpsDriver"];
            // The editor of the GazOpsDriver property is the configure dialog. EditValue with a
            // null context and provider does not return until a button is pressed, which Press
            // does from a timer.
            UITypeEditor editor = (UITypeEditor)driver.GetEditor(typeof(UITypeEditor));
            GazOpsConfiguration old = properties.GazOpsDriver;
            // Cancel must return the very same object, so Assert.Same is used. OK returns the
            // edited configuration, which SetValue stores back on the properties.
            Assert.Same(old, Press("btCancel", () => editor.EditValue(null, null, old)));
            driver.SetValue(properties, Press("btOK", () => editor.EditValue(null, null, old)));

            // The driver configuration is serialized as escaped text, so the checks look for &lt;
            // entities. They pass only if OK filled in the description and the capabilities
            // elements.
            StringWriter xml = new StringWriter();
            new XmlSerializer(typeof(GazOpsLocatorProperties)).Serialize(xml, properties);
            Assert.Contains("&lt;GAZ_DESCRIPTION&gt;Made-up addresses", xml.ToString());
            Assert.Contains("&lt;CAPABILITIES&gt;&lt;OPERATIONS_SUPPORT&gt;", xml.ToString());
            // An empty driver string makes ValidateSettings return a message instead of an empty
            // string.
            Assert.NotEqual("", new GazOpsLocatorProperties(Config("").PlugInSpecificProperties).ValidateSettings());
        }

        // The result codes of the three targets' branches.

        [Fact]
        public void AnUnknownPostcodeIsNoResultForEveryOperationAndAStaleCacheIdTimesOut()
        {
            using (Locator locator = Open(Local))
            {
                // ZX9 9ZZ is absent, so each operation returns its own NoMatchNoResult code.
                Assert.Equal(MatchResultCodes.NoMatchNoResult, Match(locator, "POSTCODE", "ZX9 9ZZ").TypeOfResult);
                Assert.Equal(GeoCodeResultCodes.NoMatchNoResult, locator.Geocode("POSTCODE", "ZX9 9ZZ", false, -1).TypeOfResult);
                Assert.Equal(RectifyResultCodes.NoMatchNoResult, locator.Rectify("POSTCODE", "ZX9 9ZZ", false, -1).TypeOfResult);
                // A fetch by DatasetId finds nothing even for the known ZX1 1AA.
                Assert.Equal(FetchRecordResultCodes.NoMatchNoResult, locator.FetchRecord("POSTCODE", "ZX1 1AA", RecordIdentifierType.DatasetId, -1).TypeOfResult);
                // A cache id that was never issued gives CachedQueryResultsTimedOut rather than a
                // match.
                Assert.Equal(MatchResultCodes.CachedQueryResultsTimedOut, Match(locator, "POSTCODE", "ZX1 1AA", "0", "gone").TypeOfResult);
            }
        }

        [Fact]
        public void StreetsFindingNoneOrSeveralWhereOneIsWantedAreNoResult()
        {
            using (Locator locator = Open(Local))
            {
                // Nowhere finds no street. High Street finds several, so Rectify and Geocode,
                // which need exactly one, give NoMatchNoResult.
                Assert.Equal(MatchResultCodes.NoMatchNoResult, Match(locator, "STREET", "Nowhere").TypeOfResult);
                Assert.Equal(RectifyResultCodes.NoMatchNoResult, locator.Rectify("STREET", "High Street", false, -1).TypeOfResult);
                Assert.Equal(GeoCodeResultCodes.NoMatchNoResult, locator.Geocode("STREET", "High Street", false, -1).TypeOfResult);
                MatchResult list = Match(locator, "STREET", "High Street");
                // RecordId 2 picked against a real High Street list also gives NoMatchNoResult.
                Assert.Equal(MatchResultCodes.NoMatchNoResult, Match(locator, "STREET", "High Street", "2", list.CacheIdentifier).TypeOfResult);
                Assert.Equal(MatchResultCodes.CachedQueryResultsTimedOut, Match(locator, "STREET", "High Street", "0", "gone").TypeOfResult);
                Assert.Equal(FetchRecordResultCodes.NoMatchNoResult, locator.FetchRecord("STREET", "S03", RecordIdentifierType.DatasetId, -1).TypeOfResult);
            }
        }

        [Fact]
        public void AddressesTooVagueOrNotFoundAndFetchesOfNoRecordAreTold()
        {
            using (Locator locator = Open(Local))
            {
                // A bare ZX1 is too vague as an address. So is Station Road under Rectify, because
                // it is in several towns.
                Assert.Equal(MatchResultCodes.NoMatchTooVague, Match(locator, "ADDRESS", "ZX1").TypeOfResult);
                Assert.Equal(RectifyResultCodes.NoMatchTooVague, locator.Rectify("ADDRESS", "Station Road", false, -1).TypeOfResult);
                Assert.Equal(MatchResultCodes.NoMatchNoResult, Match(locator, "ADDRESS", "Nowhere").TypeOfResult);
                Assert.Equal(GeoCodeResultCodes.NoMatchNoResult, locator.Geocode("ADDRESS", "Nowhere", false, -1).TypeOfResult);
                Assert.Equal(MatchResultCodes.CachedQueryResultsTimedOut, Match(locator, "ADDRESS", "Station Road", "0", "gone").TypeOfResult);
                // For addresses, an unknown family id and a DatasetId fetch give
                // GeneralErrorResult, where the other targets give NoMatchNoResult.
                Assert.Equal(FetchRecordResultCodes.GeneralErrorResult, locator.FetchRecord("ADDRESS", "999999", RecordIdentifierType.LocatorFamilyId, -1).TypeOfResult);
                Assert.Equal(FetchRecordResultCodes.GeneralErrorResult, locator.FetchRecord("ADDRESS", "100001", RecordIdentifierType.DatasetId, -1).TypeOfResult);
            }
        }

        [Fact]
        public void TheServicesRefusalsAreCustomMessagesOfEachTarget()
        {
            InOwnDomain(RefusalsAreCustomMessages);
        }

        static void RefusalsAreCustomMessages()
        {
            using (GazopsServiceStub service = GazopsServiceStub.Start())
            using (Locator locator = Open(Service(service, "planner", "kelsford")))
            {
                // This account starts unsubscribed, so match, rectify and geocode on every target
                // answer Not Subscribed.
                Assert.Equal("Not Subscribed", Match(locator, "STREET", "Mill Road").CustomMessage);
                Assert.Equal("Not Subscribed", Match(locator, "ADDRESS", "Station Road").CustomMessage);
                RectifyResult r = locator.Rectify("ADDRESS", "Station Road", false, -1);
                Assert.Equal(RectifyResultCodes.CustomMessage, r.TypeOfResult);
                Assert.Equal("Not Subscribed", r.CustomMessage);
                Assert.Equal(GeoCodeResultCodes.CustomMessage, locator.Geocode("ADDRESS", "1 High Street Ormbury", false, -1).TypeOfResult);
                foreach (string target in new[] { "POSTCODE", "STREET" })
                {
                    Assert.Equal("Not Subscribed", locator.Rectify(target, "Mill Road", false, -1).CustomMessage);
                    Assert.Equal("Not Subscribed", locator.Geocode(target, "Mill Road", false, -1).CustomMessage);
                }
                // A subscription with 0 clicks refuses even the search with Insufficient Clicks.
                service.SetSubscription(GazopsServiceStub.AddressGazetteer, 0);
                Assert.Equal("Insufficient Clicks", Match(locator, "POSTCODE", "ZX1 1AA").CustomMessage);

                // The one click left is spent by the search, so the fetch of the found record is refused
                Func<string>[] searches =
                {
                    () => Match(locator, "POSTCODE", "ZX1 1AA").CustomMessage,
                    () => locator.Rectify("POSTCODE", "ZX1 1AA", false, -1).CustomMessage,
                    () => Match(locator, "STREET", "Mill Road").CustomMessage,
                    () => locator.Rectify("STREET", "Mill Road", false, -1).CustomMessage,
                    () => locator.Geocode("STREET", "Mill Road", false, -1).CustomMessage,
                    () => Match(locator, "STREET", "High Street", "0", Match(locator, "STREET", "High Street").CacheIdentifier).CustomMessage
                };
                foreach (Func<string> search in searches)
                {
                    // The count is reset to one click before each lambda, so every case starts the
                    // same. The last lambda spends its click making the High Street list, so the
                    // pick from that list is refused.
                    service.SetSubscription(GazopsServiceStub.AddressGazetteer, 1);
                    Assert.Equal("Insufficient Clicks", search());
                }
            }
        }

        [Fact]
        public void ADriverConfigurationThatCannotBeReadStopsTheLocatorWithItsCause()
        {
            // LINKED_SERVICE must read TRUE or FALSE, and any other text fails while the locator
            // opens. The loop below removes the TargetInvocationException layers that reflection
            // adds around that failure.
            Exception e = Record.Exception(() => Open("<GAZETTEER><LINKED_SERVICE>maybe</LINKED_SERVICE></GAZETTEER>"));
            while (e is System.Reflection.TargetInvocationException) e = e.InnerException;
            // The exception left after the loop wraps the FormatException raised while reading the
            // value.
            Assert.IsType<FormatException>(e.InnerException);
        }

        [Fact]
        public void AWrongPasswordListsNoTargetsAndSearchesAskToCheckTheSecuritySettings()
        {
            InOwnDomain(AWrongPasswordListsNoTargets);
        }

        static void AWrongPasswordListsNoTargets()
        {
            using (GazopsServiceStub service = GazopsServiceStub.Start())
            using (Locator locator = Open(Service(service, "planner", "wrong")))
            {
                // With an incorrect password, Capabilities returns an empty target list rather
                // than throwing.
                Assert.Empty(locator.Capabilities().TargetElements);
                // Match returns the service's security message as a CustomMessage.
                Assert.Equal("Invalid Security Token. Please check Security Settings", Match(locator, "POSTCODE", "ZX1 1AA").CustomMessage);
            }
        }

        /// <summary>
        /// Runs show, which opens the configure dialog, and presses the named button once the dialog
        /// shows the local driver; closes every form after 30 seconds.
        /// </summary>
        static object Press(string button, Func<object> show)
        {
            // The start time drives both the 30-second cut-off inside the timer and the assert
            // after show returns.
            DateTime started = DateTime.Now;
            // A WinForms timer ticks on this thread, so it still fires while show() waits inside
            // the dialog's message loop; it ticks every 150 ms.
            using (Timer timer = new Timer { Interval = 150 })
            {
                // The dialog is clicked only once its tabMain control has tabLocal selected.
                timer.Tick += delegate
                {
                    // ToArray takes a copy, because closing forms changes Application.OpenForms
                    // while the loop runs.
                    foreach (Form form in Application.OpenForms.Cast<Form>().Where(f => f.Visible).ToArray())
                    {
                        // After 30 seconds every visible form is closed, so a dialog that never
                        // reached tabLocal cannot hang the run; the assert below then fails.
                        if (DateTime.Now.Subtract(started).TotalSeconds > 30)
                            form.Close();
                        else if (form.GetType().Name == "frmConfigureGaz" && ((TabControl)form.Controls.Find("tabMain", true)[0]).SelectedTab.Name == "tabLocal")
                        {
                            // The timer stops before the click, so a later tick cannot press a
                            // second time while the dialog is closing.
                            timer.Stop();
                            ((Button)form.Controls.Find(button, true)[0]).PerformClick();
                        }
                    }
                };
                timer.Start();
                // Returns only after the dialog closes, and passes on whatever EditValue returned.
                object result = show();
                Assert.True(DateTime.Now.Subtract(started).TotalSeconds < 30, "the dialog was still open after 30 seconds");
                return result;
            }
        }
    }
}
