/*
 * Opens the example postcode locator directly from its assembly and table file beside the test
 * binaries, then checks the locator's operations against known rows of that table. Every test
 * builds a fresh locator through Open and disposes it with using, so the only state shared between
 * tests is the static diagnostic-capture switch, which one test turns on and restores in finally.
 * The last test runs the example program under mono as a child process and checks its standard
 * output.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Threading.Tasks;
using Xunit;
using ZALLETIA.LocatorHub.Client;
using ZALLETIA.LocatorHub.Client.Configuration;

namespace ZALLETIA.Tests.Kernal
{
    /// <summary>
    /// The Kernal's jobs as a user of the library runs them: the example postcode-table locator
    /// (examples/PostcodeLocator, copied beside the tests with its table) opened through
    /// LocatorFactory, and the example program that opens it from its own app.config.
    /// </summary>
    public class PostcodeLocatorTests
    {
        /// <summary>
        /// Base directory of the test run; Open expects PostcodeLocator.dll and postcodes.db to sit
        /// here.
        /// </summary>
        static string Here { get { return AppDomain.CurrentDomain.BaseDirectory; } }

        static Locator Open()
        {
            // Builds a direct-connect configuration by hand rather than from app.config: the
            // locator is found by assembly folder, assembly name and type name, and the table's
            // path reaches it only as the ConnectionString plug-in property.
            LocatorConfig config = new LocatorConfig();
            config.LocatorId = "POSTCODES";
            config.Name = config.Description = "Postcodes";
            config.TypeOfConnection = TypeOfLocatorConnection.DirectConnect;
            config.AssemblyFolder = Here;
            config.AssemblyName = "PostcodeLocator.dll";
            config.TypeName = "ZALLETIA.LocatorHub.Examples.PostcodeLocator.PostcodeTableLocator";
            PlugInPropertyConfig connection = new PlugInPropertyConfig();
            connection.Name = "ConnectionString";
            connection.Value = "SQLLITE:Data Source=" + Path.Combine(Here, "postcodes.db");
            config.PlugInSpecificProperties.LocatorProperties.Add(connection);
            return LocatorFactory.OpenLocator(config, (ICacheProvider)null, null);
        }

        /// <summary>
        /// Formats a point as X,Y so coordinates compare as one string, e.g. a point at (450030,
        /// 200040) gives "450030,200040".
        /// </summary>
        static string At(Point p) { return p.X + "," + p.Y; }

        [Fact]
        public void MatchFindsAPostcodeAsStoredAndNothingForAnUnknownOneOrTarget()
        {
            using (Locator locator = Open())
            {
                // A postcode written as stored gives a single match whose LOCATOR_POINT column
                // holds a Point, with coordinate system 27700 on the result.
                MatchResult r = locator.Match("POSTCODE", "ZZ1 1AB", false, "", -1, "");
                Assert.Equal(MatchResultCodes.SingleMatch, r.TypeOfResult);
                Assert.Equal("450030,200040", At((Point)r.MatchedRecord.GetValue("LOCATOR_POINT")));
                Assert.Equal(27700, r.ReturnedCoordinateSystem);

                // An unknown postcode gives no result, while an unknown target name is reported as
                // unrecognised even for a postcode that exists.
                Assert.Equal(MatchResultCodes.NoMatchNoResult, locator.Match("POSTCODE", "ZZ9 9ZZ", false, "", -1, "").TypeOfResult);
                Assert.Equal(MatchResultCodes.UnrecognisedTarget, locator.Match("STREET", "ZZ1 1AB", false, "", -1, "").TypeOfResult);
            }
        }

        [Fact]
        public void GeocodeReadsAPostcodeWrittenWithoutItsSpace()
        {
            using (Locator locator = Open())
            {
                // ZZ107QP has no space yet geocodes to the stored point, so the locator does not
                // depend on the space being written.
                GeocodeResult r = locator.Geocode("POSTCODE", "ZZ107QP", false, -1);
                Assert.Equal(GeoCodeResultCodes.GeocodeSuccessful, r.TypeOfResult);
                Assert.Equal("447800,198650", At(r.GeocodedLocation));
            }
        }

        [Fact]
        public void RectifyReadsAPostcodeInLowerCase()
        {
            using (Locator locator = Open())
            {
                // Lower-case input still matches, and the description comes back in the table's
                // upper-case, spaced form.
                RectifyResult r = locator.Rectify("POSTCODE", "zz3 9ht", false, -1);
                Assert.Equal(RectifyResultCodes.SingleMatch, r.TypeOfResult);
                Assert.Equal("ZZ3 9HT", r.MatchedRecord.GetValue("LOCATOR_DESCRIPTION"));
            }
        }

        [Fact]
        public void FetchRecordFetchesByRecordIdAndNothingForAnEmptyOne()
        {
            using (Locator locator = Open())
            {
                // The postcode itself serves as the record id; the point is read from the first
                // row of TableData rather than from a matched record.
                FetchRecordResult r = locator.FetchRecord("POSTCODE", "ZZ2 4BX", RecordIdentifierType.LocatorId, -1);
                Assert.Equal(FetchRecordResultCodes.SingleRecord, r.TypeOfResult);
                Assert.Equal("452500,201200", At((Point)r.TableData.Rows[0]["LOCATOR_POINT"]));

                // An empty id returns no match rather than throwing.
                Assert.Equal(FetchRecordResultCodes.NoMatchNoResult, locator.FetchRecord("POSTCODE", "", RecordIdentifierType.LocatorId, -1).TypeOfResult);
            }
        }

        [Fact]
        public void ReverseGeocodeListsTheNearestPostcodesFirstWithinTheRadiusAndCount()
        {
            using (Locator locator = Open())
            {
                // Searches around (450000, 200010) within 200 m for up to 10 rows: ZZ1 1AA lies 10
                // m off and comes first, the next lies sqrt(30² + 30²) ≈ 42.43 m off, and ZZ1 1AD
                // is third, so rows are ordered by LH_REVERSEGEOCODE_DISTANCE.
                ReverseGeocodeResult all = locator.ReverseGeocode("POSTCODE", new Point(450000, 200010), -1, 200, DistanceUnits.Meters, 10, -1);
                Assert.Equal(ReverseGeocodeResultCodes.Successful, all.TypeOfResult);
                Assert.Equal(3, all.TableData.Rows.Count); // ZZ1 1AE lies 290 m away
                Assert.Equal("ZZ1 1AA", all.TableData.Rows[0]["LOCATOR_FAMILY_ID"]);
                Assert.Equal(10.0, (double)all.TableData.Rows[0]["LH_REVERSEGEOCODE_DISTANCE"], 6);
                Assert.Equal(Math.Sqrt(30 * 30 + 30 * 30), (double)all.TableData.Rows[1]["LH_REVERSEGEOCODE_DISTANCE"], 6);
                Assert.Equal("ZZ1 1AD", all.TableData.Rows[2]["LOCATOR_FAMILY_ID"]);

                // The same 200 m radius written as 0.2 km but capped at 2 rows; distances come
                // back in the requested unit, so the nearest 10 m reads as 0.01.
                ReverseGeocodeResult two = locator.ReverseGeocode("POSTCODE", new Point(450000, 200010), -1, 0.2, DistanceUnits.Kilometers, 2, -1);
                Assert.Equal(2, two.TableData.Rows.Count);
                Assert.Equal(0.01, (double)two.TableData.Rows[0]["LH_REVERSEGEOCODE_DISTANCE"], 6);
            }
        }

        [Fact]
        public void CapabilitiesListThePostcodeTargetInBritishNationalGrid()
        {
            using (Locator locator = Open())
            {
                // POSTCODE is the first target element, and 27700 is the British National Grid
                // code named in the test.
                LocatorCapabilities c = locator.Capabilities();
                Assert.Equal(CapabilitiesResultCodes.CapabilitiesListed, c.TypeOfResult);
                Assert.Equal(27700, c.CoordinateSystem);
                Assert.Equal("POSTCODE", c.TargetElements[0].TargetElementIdentity);
            }
        }

        [Fact]
        public void TheTraceOfTheLastOperationShowsItsArgumentsAndQueries()
        {
            // Capture is a static switch seen by every locator, so it is reset in finally even
            // when an assertion throws, keeping later tests from tracing.
            DiagnosticEnvironment.CaptureDiagnosticData = true;
            try
            {
                using (Locator locator = Open())
                {
                    locator.Geocode("POSTCODE", "ZZ2 4BY", false, -1);
                    // The trace of the Geocode call must show the operation, the postcode argument
                    // and the query on the POSTCODES table; the last check only rules out that
                    // exact timing line.
                    string trace = DiagnosticEnvironment.RetrieveLastRunDiagnosticData(locator);
                    Assert.Contains("Operation : Geocode", trace);
                    Assert.Contains("ZZ2 4BY", trace);
                    Assert.Contains("FROM POSTCODES WHERE POSTCODE IN", trace);
                    Assert.DoesNotContain("Opening Database Connection : 0 seconds", trace);
                }
            }
            finally
            {
                DiagnosticEnvironment.CaptureDiagnosticData = false;
            }
        }

        [Fact]
        public void TheExampleProgramRunsTheOperationNamedOnItsCommandLine()
        {
            // The path climbs four directories from the test output to the example's Debug build.
            ExampleMatches(Path.GetFullPath(Path.Combine(Here, "../../../../examples/LocatorExample/bin/Debug/LocatorExample.exe")), "POSTCODES");
        }

        /// <summary>The example program finds "zz1 1ad" on the locator of its app.config named.</summary>
        internal static void ExampleMatches(string exe, string locatorId)
        {
            // Runs the program under mono with locator id, operation, target and a lower-case
            // postcode, quoted because it holds a space.
            ProcessStartInfo start = new ProcessStartInfo("mono", "\"" + exe + "\" " + locatorId + " match POSTCODE \"zz1 1ad\"");
            start.UseShellExecute = false;
            start.RedirectStandardOutput = true;
            using (Process program = Process.Start(start))
            {
                // Reading standard output starts before waiting, so a full output pipe cannot
                // stall the child while the test waits for it to exit.
                Task<string> output = program.StandardOutput.ReadToEndAsync();
                // Waits up to 60 seconds; a program still running is killed before the assertion
                // fails.
                bool exited = program.WaitForExit(60000);
                if (!exited)
                    program.Kill();
                Assert.True(exited);
                // The result is printed as XML, so the checks match element text, with the matched
                // point inside a V element.
                Assert.Contains("<TypeOfResult>SingleMatch</TypeOfResult>", output.Result);
                Assert.Contains("<V>450100,200000</V>", output.Result);
            }
        }
    }
}
