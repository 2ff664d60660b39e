/*
 * Exercises the locator client end to end against the test assembly's own plug-ins: opening a
 * locator through LocatorFactory from the app.config section or from a LocatorConfig built in
 * code, finding plug-ins by scanning a folder's subfolders, keeping cached data sets, and reading
 * and writing plug-in properties. It also round-trips every result type through XmlSerializer and
 * checks the values that come back. Some tests change process or thread state (current directory,
 * thread culture) and restore it in finally blocks, so later tests see the original state.
 * DefaultDesktopCacheTests reaches the cache's private static store by reflection to age an entry.
 */
using System;
using System.Configuration;
using System.Data;
using System.IO;
using System.Linq;
using System.Xml.Serialization;
using Xunit;
using ZALLETIA.LocatorHub.Client;
using ZALLETIA.LocatorHub.Client.CacheEngine;
using ZALLETIA.LocatorHub.Client.Configuration;

namespace ZALLETIA.Tests.Client
{
    public class LocatorFactoryTests
    {
        /// <summary>
        /// The folder the test assembly and its copied plug-ins load from; both the config-driven
        /// and folder-scanning tests resolve plug-in files relative to it.
        /// </summary>
        static string Here { get { return AppDomain.CurrentDomain.BaseDirectory; } }

        [Fact]
        public void OpensTheLocatorConfiguredUnderItsIdWithTheConfiguredCacheAndConversion()
        {
            // Saved so the finally block can put the process-wide current directory back even when
            // an assertion fails.
            string before = Directory.GetCurrentDirectory();
            Directory.SetCurrentDirectory(Here); // app.config names the plug-in folder "."
            try
            {
                using (Locator locator = LocatorFactory.OpenLocator("ECHO"))
                {
                    // The expected NAME and LOC come from the ECHO entry's Prefix and Origin after
                    // its configured conversion. A non-empty CacheIdentifier shows that a cache
                    // was passed in, because EchoLocator only sets the identifier when it has one.
                    MatchResult r = locator.Match("HIGH ST", "", false, "", 27700, "");

                    Assert.Equal("Echo:HIGH ST", r.MatchedRecord.GetValue("NAME"));
                    Assert.Equal("531000,180000", r.MatchedRecord.GetValue("LOC").ToString());
                    Assert.NotEqual("", r.CacheIdentifier);
                }
                // An id with no entry in the configuration gives null rather than an exception.
                Assert.Null(LocatorFactory.OpenLocator("NONE"));
            }
            finally
            {
                Directory.SetCurrentDirectory(before);
            }
        }

        [Fact]
        public void OpensAPlugInLocatorFromAConfigBuiltInCode()
        {
            LocatorConfig config = new LocatorConfig();
            // Any id works here; the locator is built straight from this object and no
            // configuration lookup is made.
            config.LocatorId = "{cf396eda-14fb-438f-bf86-896a980e1e36}";
            config.Name = "Echo";
            config.Description = "";
            config.TypeOfConnection = TypeOfLocatorConnection.DirectConnect;
            config.AssemblyName = "ZALLETIA.Tests.dll";
            config.AssemblyFolder = Here;
            config.TypeName = typeof(EchoLocator).FullName;
            PlugInPropertyConfig prop = new PlugInPropertyConfig();
            prop.Name = "Origin";
            // Parsed by PointTextConverter into Point(1.5, 2) when EchoLocatorProperties is filled
            // from this config.
            prop.Value = "1.5,2";
            config.PlugInSpecificProperties.LocatorProperties.Add(prop);

            using (Locator locator = LocatorFactory.OpenLocator(config, new DefaultDesktopCache(), null))
            {
                MatchResult r = locator.Match("X", "", false, "", 27700, "");
                Assert.Equal("X", r.MatchedRecord.GetValue("NAME"));
                Assert.Equal("1.5,2", r.MatchedRecord.GetValue("LOC").ToString());
            }
        }

        [Fact]
        public void FindsLocatorConversionAndCachePlugInsInTheSubfoldersOfAFolder()
        {
            // A fresh GUID-named temp folder keeps this test's scan from seeing plug-ins left by
            // other runs.
            string root = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
            string sub = Directory.CreateDirectory(Path.Combine(root, "Echo")).FullName;
            // The client assembly is copied beside the test assembly because the plug-in types
            // derive from and reference types in it.
            foreach (string dll in new[] { "ZALLETIA.Tests.dll", "ZALLETIA.LocatorHub.Client.dll" })
                File.Copy(Path.Combine(Here, dll), Path.Combine(sub, dll));
            try
            {
                // Single() fails unless exactly one locator plug-in is found; EchoLocator is the
                // only type in the test assembly carrying LocatorPlugIn.
                PlugInDefinition locator = LocatorFactory.FindLocalLocatorPlugIns(root, false).Single();
                Assert.Equal(typeof(EchoLocator).FullName, locator.TypeName);
                Assert.Equal("Echo", locator.Name);
                // AssemblyFolder is the full path of the subfolder the DLL sits in, not the root
                // that was scanned.
                Assert.Equal(sub, locator.AssemblyFolder);
                Assert.Equal("ZALLETIA.Tests.dll", locator.AssemblyFileName);
                // PropertyDefinitionType is taken from the third argument of the LocatorPlugIn
                // attribute on EchoLocator.
                Assert.Equal(typeof(EchoLocatorProperties).FullName, locator.PropertyDefinitionType.FullName);
                // With the second argument true, the same folder yields no locator plug-ins.
                Assert.Empty(LocatorFactory.FindLocalLocatorPlugIns(root, true));
                Assert.Equal(typeof(ShiftConversion).FullName, LocatorFactory.FindCoordinateConversionPlugIns(root).Single().TypeName);
                Assert.Equal(typeof(SessionCache).FullName, LocatorFactory.FindCacheProviderPlugIns(root).Single().TypeName);
                // A root folder that does not exist gives an empty result, not an exception.
                Assert.Empty(LocatorFactory.FindCacheProviderPlugIns(Path.Combine(root, "missing")));
            }
            finally
            {
                // Deletes the copied DLLs recursively, whether or not the assertions passed.
                Directory.Delete(root, true);
            }
        }
    }

    public class DefaultDesktopCacheTests
    {
        [Fact]
        public void KeepsADataSetBetweenCallsUntilItExpires()
        {
            DataSet ds = new DataSet();
            DataTable t = ds.Tables.Add("PICKS");
            t.Columns.Add("ID", typeof(int));
            t.Rows.Add(7);
            // Saving and opening use separate instances, so the test passes only if the store is
            // shared across instances; the reflection below finds it as a private static field
            // named _Items.
            string id = new DefaultDesktopCache().SaveToCache(ds);

            DataSet back = new DefaultDesktopCache().OpenFromCache(id);
            Assert.Equal(7, back.Tables["PICKS"].Rows[0]["ID"]);

            // Age the saved item past its 30 minutes; the next save sweeps it out.
            var items = (System.Collections.IList)typeof(DefaultDesktopCache).GetField("_Items", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static).GetValue(null);
            // Each stored item exposes public id and expire fields; only the entry just saved is
            // pushed one minute into the past.
            foreach (object item in items)
                if ((string)item.GetType().GetField("id").GetValue(item) == id)
                    item.GetType().GetField("expire").SetValue(item, DateTime.Now.AddMinutes(-1));
            new DefaultDesktopCache().SaveToCache(new DataSet());
            // The sweep triggered by the previous save has removed the expired entry, so opening
            // its id gives null.
            Assert.Null(new DefaultDesktopCache().OpenFromCache(id));
        }
    }

    public class PlugInPropertiesTests
    {
        [Fact]
        public void ReadsPropertiesFromConfigurationAndWritesThemBackThroughTheirConverters()
        {
            // Reads the LocatorList section from the test's app.config, the same section
            // LocatorFactory.OpenLocator("ECHO") uses.
            var section = (LocatorListConfigurationSection)ConfigurationManager.GetSection("LocatorList");
            var props = new EchoLocatorProperties(section.Locators["ECHO"].PlugInSpecificProperties);
            Assert.Equal("Echo:", props.Prefix);
            Assert.Equal(180000, props.Origin.Y);
            // Limit carries PlugInProperty with no name, yet it is still read from the config
            // entry, here as 25.
            Assert.Equal(25, props.Limit);

            // Only Origin changes; the write below must still carry the unchanged Limit.
            props.Origin = new Point(1, 2);
            PlugInPropertyConfigCollection written = props.ConvertToConfigSection().LocatorProperties;
            // Origin is written through PointTextConverter.ConvertTo, which gives
            // Point.ToString(), so Point(1, 2) becomes "1,2".
            Assert.Equal("1,2", written["Origin"].Value);
            Assert.Equal("25", written["Limit"].Value);

            // The same properties as XML, as a plug-in reads them from an XmlReader.
            var ser = new XmlSerializer(typeof(EchoLocatorProperties));
            var sw = new StringWriter();
            ser.Serialize(sw, props);
            // Deserializing needs EchoLocatorProperties' parameterless constructor.
            var read = (EchoLocatorProperties)ser.Deserialize(new StringReader(sw.ToString()));
            Assert.Equal("Echo:", read.Prefix);
            Assert.Equal("1,2", read.Origin.ToString());
        }
    }

    public class ResultSerializationTests
    {
        static T RoundTrip<T>(T value)
        {
            var ser = new XmlSerializer(typeof(T));
            var ms = new MemoryStream();
            ser.Serialize(ms, value);
            // Rewinds the stream after writing; without it Deserialize would start at the end of
            // the data and find nothing to read.
            ms.Position = 0;
            return (T)ser.Deserialize(ms);
        }

        /// <summary>
        /// One column for each column type, so the table tests cover string, long, boolean, point
        /// and envelope values.
        /// </summary>
        static readonly LocatorColumn[] Columns = {
            new LocatorColumn("NAME", LocatorColumnType.String), new LocatorColumn("UPRN", LocatorColumnType.Long),
            new LocatorColumn("LIVE", LocatorColumnType.Boolean), new LocatorColumn("LOC", LocatorColumnType.Point),
            new LocatorColumn("BOX", LocatorColumnType.Envelope) };

        /// <summary>
        /// Row one fills every column; row two sets only NAME and LIVE, so its UPRN, LOC and BOX
        /// stay unset.
        /// </summary>
        static LocatorResultTable Table()
        {
            var table = new LocatorResultTable(Columns);
            LocatorResultRow row = table.Rows.InsertNewRow();
            row["NAME"] = "1 HIGH ST"; row["UPRN"] = 100L; row["LIVE"] = true; row["LOC"] = new Point(1, 2); row["BOX"] = new Envelope(0, 0, 3, 4);
            row = table.Rows.InsertNewRow();
            row["NAME"] = "2 HIGH ST"; row["LIVE"] = false;
            return table;
        }

        static void AssertTable(LocatorResultTable t)
        {
            DataTable dt = t.ToDataTable();
            // LIVE must come back typed as bool, not as text, after the XML round trip.
            Assert.Equal(typeof(bool), dt.Columns["LIVE"].DataType);
            Assert.Equal(new object[] { "1 HIGH ST", 100L, true }, dt.Rows[0].ItemArray.Take(3).ToArray());
            // Point and envelope values are compared through their text: Point(1, 2) gives "1,2"
            // and Envelope(0, 0, 3, 4) gives "0,0,3,4".
            Assert.Equal("1,2 0,0,3,4", dt.Rows[0]["LOC"] + " " + dt.Rows[0]["BOX"]);
            // The columns row two never set come back as DBNull.Value.
            Assert.Equal(new object[] { "2 HIGH ST", DBNull.Value, false, DBNull.Value, DBNull.Value }, dt.Rows[1].ItemArray);
        }

        [Fact]
        public void EveryResultTypeRoundTripsThroughXmlSerializer()
        {
            var record = new LocatorMatchedRecord(Columns);
            record["NAME"] = "1 HIGH ST"; record["LIVE"] = true; record["LOC"] = new Point(1, 2);
            var match = new MatchResult { TypeOfResult = MatchResultCodes.SingleMatch, MatchedRecord = record, CoordinateSystemStatus = CoordinateProjectionStatus.Unknown, PickListItems = new PickItemCollection { new PickItem(0.5, "HIGH ST", 9, true) } };
            MatchResult m = RoundTrip(match);
            Assert.Equal(MatchResultCodes.SingleMatch, m.TypeOfResult);
            Assert.Equal(CoordinateProjectionStatus.Unknown, m.CoordinateSystemStatus);
            // UPRN was never set on the record, so its slot reads DBNull.Value after the round
            // trip.
            Assert.Equal(new object[] { "1 HIGH ST", DBNull.Value, true }, m.MatchedRecord.ToDataTable().Rows[0].ItemArray.Take(3).ToArray());
            Assert.Equal("1,2", m.MatchedRecord["LOC"].ToString());
            Assert.Equal("HIGH ST", m.PickListItems.Single().Description);

            // Where the culture writes a decimal comma
            var scored = new LocatorMatchedRecord(new[] { new LocatorColumn("SCORE", LocatorColumnType.Double), new LocatorColumn("AT", LocatorColumnType.Point) });
            scored["SCORE"] = 97.5; scored["AT"] = new Point(-1.25, 52.5);
            // Saved so the finally block restores the thread's culture for later tests on the same
            // thread.
            var culture = System.Threading.Thread.CurrentThread.CurrentCulture;
            System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("de-DE");
            try
            {
                var read = RoundTrip(new MatchResult { TypeOfResult = MatchResultCodes.SingleMatch, MatchedRecord = scored }).MatchedRecord;
                // Under de-DE, 97.5 would be written "97,5"; getting back exactly 97.5 and -1.25
                // shows the XML form does not depend on the thread culture.
                Assert.Equal(97.5, read["SCORE"]);
                Assert.Equal(-1.25, ((Point)read["AT"]).X);
            }
            finally { System.Threading.Thread.CurrentThread.CurrentCulture = culture; }

            // Reuses the record from the match test, so the same record type is checked inside a
            // second result type.
            var rectify = RoundTrip(new RectifyResult { TypeOfResult = RectifyResultCodes.SingleMatch, MatchedRecord = record });
            Assert.Equal("1 HIGH ST", rectify.MatchedRecord["NAME"]);

            var geocode = RoundTrip(new GeocodeResult { TypeOfResult = GeoCodeResultCodes.GeocodeSuccessful, GeocodedLocation = new Point(5, 6) });
            Assert.Equal("5,6", geocode.GeocodedLocation.ToString());

            var fetch = RoundTrip(new FetchRecordResult { TypeOfResult = FetchRecordResultCodes.ManyRecords, TableData = Table() });
            Assert.Equal(FetchRecordResultCodes.ManyRecords, fetch.TypeOfResult);
            AssertTable(fetch.TableData);

            // Built through the constructor rather than an initializer; the Limit enum value must
            // survive alongside the table.
            var reverse = RoundTrip(new ReverseGeocodeResult(ReverseGeocodeResultCodes.Successful, Table(), ReverseGeocodeLimit.MaximumCount));
            Assert.Equal(ReverseGeocodeLimit.MaximumCount, reverse.Limit);
            AssertTable(reverse.TableData);

            var caps = new LocatorCapabilities { TypeOfResult = CapabilitiesResultCodes.CapabilitiesListed, CoordinateSystem = 27700 };
            caps.TargetElements.Add(new TargetElementDefinition("PC", "Postcode", "A full postcode"));
            // Only the target element's name is checked after the round trip, not its code or
            // description.
            Assert.Equal("Postcode", RoundTrip(caps).TargetElements.Single().TargetElementName);
        }
    }
}
