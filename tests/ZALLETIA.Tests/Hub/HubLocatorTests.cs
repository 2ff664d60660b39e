using System;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using Xunit;
using ZALLETIA.LocatorHub.Client;
using ZALLETIA.LocatorHub.Client.Configuration;

namespace ZALLETIA.Tests.Hub
{
    /// <summary>The LocatorHub stand-in (stubs/LocatorHubService) on a free loopback port for one test class.</summary>
    public class HubStandIn : IDisposable
    {
        public readonly Stubs.LocatorHubService Service = new Stubs.LocatorHubService(0);

        public HubStandIn()
        {
            // Mono's first SOAP proxy in an AppDomain installs System.Web's configuration system, which
            // does not read this test AppDomain's config file (a program's own exe config it does read):
            // put the client configuration system back so the other tests still find their LocatorList.
            FieldInfo system = typeof(ConfigurationManager).GetField("configSystem", BindingFlags.NonPublic | BindingFlags.Static);
            object client = system.GetValue(null);
            new HubInformation(Service.Url);
            system.SetValue(null, client);
        }

        public void Dispose() { Service.Dispose(); }

        static HubStandIn()
        {
            // Under Mono the client's requests leave the timer scheduler a re-sort pending; an abort
            // inside that sort, as xunit unloads the test AppDomain, deadlocks the runner. A timer
            // due at once, when the domain starts to unload, has the scheduler sort before that.
            AppDomain.CurrentDomain.DomainUnload += delegate
            {
                using (ManualResetEvent ran = new ManualResetEvent(false))
                using (new Timer(_ => ran.Set(), null, 0, Timeout.Infinite))
                    ran.WaitOne(5000);
            };
        }
    }

    /// <summary>
    /// 003's hub jobs as a user of the client runs them: locators hosted on a LocatorHub (the
    /// stand-in, which hosts the example postcode-table locator as POSTCODES and the GazOps locator
    /// on the local driver stand-in as GAZOPS_LOCAL) listed, opened by
    /// remote id with and without a token, and opened by id from an app.config by the example program.
    /// </summary>
    public class HubLocatorTests : IClassFixture<HubStandIn>
    {
        readonly string Url;

        public HubLocatorTests(HubStandIn hub) { Url = hub.Service.Url; }

        static string At(Point p) { return p.X + "," + p.Y; }

        [Fact]
        public void TheHubListsTheLocatorsItHosts()
        {
            RemoteLocator[] listed = LocatorFactory.FindRemoteLocatorPlugIns(Url);
            Assert.Equal(new[] { "POSTCODES", "GAZOPS_LOCAL" }, listed.Select(l => l.LocatorId));
            Assert.Equal("Postcodes", listed[0].LocatorName);
            Assert.Equal(2, new HubInformation(Url, AuthenticationMode.None, "", "").ListLocators().Length);
        }

        [Theory]
        [InlineData(false)]
        [InlineData(true)]
        public void AHubLocatorsPickListIsKeptAndThePickedItemMatchedWithItsCacheId(bool compressed)
        {
            using (Locator locator = LocatorFactory.OpenLocator("GAZOPS_LOCAL", Url, compressed))
            {
                MatchResult list = locator.Match("STREET", "High Street", false, "", -1, "");
                Assert.Equal(MatchResultCodes.PickList, list.TypeOfResult);
                string picked = list.PickListItems.First(p => p.Description == "High Street, Ormbury").RecordId.ToString();
                MatchResult street = locator.Match("STREET", "High Street", false, picked, -1, list.CacheIdentifier);
                Assert.Equal(MatchResultCodes.SingleMatch, street.TypeOfResult);
                Assert.Equal("S01", street.MatchedRecord.GetValue("LOCATOR_ID"));
            }
        }

        [Theory]
        [InlineData(false)]
        [InlineData(true)]
        public void AHubLocatorAnswersEveryOperationPlainAndCompressed(bool compressed)
        {
            using (Locator locator = LocatorFactory.OpenLocator("POSTCODES", Url, compressed))
            {
                MatchResult m = locator.Match("POSTCODE", "ZZ1 1AB", false, "", 27700, "");
                Assert.Equal(MatchResultCodes.SingleMatch, m.TypeOfResult);
                Assert.Equal("450030,200040", At((Point)m.MatchedRecord.GetValue("LOCATOR_POINT")));
                Assert.Equal("447800,198650", At(locator.Geocode("POSTCODE", "ZZ107QP", false, 27700).GeocodedLocation));
                Assert.Equal("ZZ3 9HT", locator.Rectify("POSTCODE", "zz3 9ht", false, 27700).MatchedRecord.GetValue("LOCATOR_DESCRIPTION"));
                FetchRecordResult f = locator.FetchRecord("POSTCODE", "ZZ2 4BX", RecordIdentifierType.LocatorId, 27700);
                Assert.Equal("452500,201200", At((Point)f.TableData.Rows[0]["LOCATOR_POINT"]));
                ReverseGeocodeResult r = locator.ReverseGeocode("POSTCODE", new Point(450000, 200010), 27700, 0.2, DistanceUnits.Kilometers, 2, 27700);
                Assert.Equal(2, r.TableData.Rows.Count);
                Assert.Equal("ZZ1 1AA", r.TableData.Rows[0]["LOCATOR_FAMILY_ID"]);
                Assert.Equal("POSTCODE", locator.Capabilities().TargetElements.Single().TargetElementIdentity);
            }
        }

        [Fact]
        public void ATokenFromTheHubsSignInGoesWithEachCallAndRefusedCredentialsAreReported()
        {
            LocatorFactory.AlwaysUseHttpsForGeneratedTokenUrl = false; // the stand-in serves http only
            try
            {
                using (Locator locator = LocatorFactory.OpenLocator("POSTCODES", Url, true, null, AuthenticationMode.Token, "hubuser", "hubpass"))
                    Assert.Equal(GeoCodeResultCodes.GeocodeSuccessful, locator.Geocode("POSTCODE", "ZZ1 1AB", false, 27700).TypeOfResult);
                Assert.Equal(2, new HubInformation(Url, AuthenticationMode.Token, "hubuser", "hubpass").ListLocators().Length);
                Assert.Equal(2, new HubInformation(Url, AuthenticationMode.Token, "mapper", "a&b+c").ListLocators().Length);
                using (Locator locator = LocatorFactory.OpenLocator("POSTCODES", Url, false, null, AuthenticationMode.Token, "hubuser", "wrong"))
                    Assert.Equal("Unable to connect to Token Service", Assert.Throws<Exception>(() => locator.Match("POSTCODE", "ZZ1 1AB", false, "", 27700, "")).Message);
            }
            finally
            {
                LocatorFactory.AlwaysUseHttpsForGeneratedTokenUrl = true;
            }
        }

        [Fact]
        public void TheExampleProgramRunsTheHubLocatorOfItsAppConfigAsALocalOne()
        {
            // A copy of the example whose app.config points its hub entry at this class's port.
            string built = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../examples/LocatorExample/bin/Debug"));
            string copy = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName;
            try
            {
                foreach (string file in new[] { "LocatorExample.exe", "ZALLETIA.LocatorHub.Client.dll" })
                    File.Copy(Path.Combine(built, file), Path.Combine(copy, file));
                string config = File.ReadAllText(Path.Combine(built, "LocatorExample.exe.config"));
                File.WriteAllText(Path.Combine(copy, "LocatorExample.exe.config"), config.Replace("http://127.0.0.1:8095/LocatorHub/LocatorHub.asmx", Url));
                Kernal.PostcodeLocatorTests.ExampleMatches(Path.Combine(copy, "LocatorExample.exe"), "HUBPOSTCODES");
            }
            finally
            {
                Directory.Delete(copy, true);
            }
        }
    }
}
