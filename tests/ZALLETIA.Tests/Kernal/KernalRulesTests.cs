/*
 * Tests Kernal building blocks directly, without a locator. It covers parse validation and
 * post-process conditions on hand-made elements and score tables, and loaders and compressed term
 * fields against a temporary SQLite file. A small point-table target is used for reverse geocoding
 * and geocoding, and number and field parsers expand candidates by query or from cached rows. The
 * rest covers the text and folder validators, the XML type converters and the resolution editor
 * form. Each database test gets a new file from WithDatabase, which deletes the file afterwards.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using Xunit;
using ZALLETIA.LocatorHub.Client;
using ZALLETIA.LocatorHub.DataManipulation;
using ZALLETIA.LocatorHub.Examples.PostcodeLocator;
using ZALLETIA.LocatorHub.Framework.Connectivity;
using ZALLETIA.LocatorHub.Kernal;
using ZALLETIA.LocatorHub.Kernal.CompressedFields;
using ZALLETIA.LocatorHub.Kernal.Configuration;
using ZALLETIA.LocatorHub.Kernal.Diagnostics;
using ZALLETIA.LocatorHub.Kernal.ParserMatchingMethod;
using ZALLETIA.LocatorHub.Kernal.PostcodeMatchingMethod;
using ZALLETIA.LocatorHub.Kernal.SpatialTheme;

namespace ZALLETIA.Tests.Kernal
{
    /// <summary>
    /// Rules of the Kernal pieces whose locators and loaders are not in this code base: parser
    /// conditions, the data loaders, settings validation, the configuration converters and editor.
    /// </summary>
    public class KernalRulesTests
    {
        /// <summary>A loader as a data-manipulation plug-in derives it.</summary>
        class Loader : DataManipulationLoadAndCookParserMethod
        {
            /// <summary>
            /// Null is passed as the first base argument. Progress and cancellation reach the
            /// loader only through inNotify.
            /// </summary>
            public Loader(FrameworkNotification inNotify) : base(null, inNotify) { }
        }

        /// <summary>Points in a table X, Y, FAMILY_ID; two rows looked ahead for duplicates.</summary>
        class PointsTarget : PostcodeMatchingMethodTargetLogic
        {
            /// <summary>
            /// Table PTS, with X and Y as the coordinate columns and FAMILY_ID as the id; the other
            /// base arguments are fixed as shown.
            /// </summary>
            public PointsTarget() : base("PTS", false, "X", "Y", "FAMILY_ID", "") { }
            /// <summary>
            /// Reverse geocoding reads the same PTS table that the target matches against.
            /// </summary>
            protected override string ReverseGeocodeTableName { get { return TableName; } }
            protected override int RadiusLimit { get { return 2; } }
        }

        /// <summary>
        /// A street element's parser that, like the number parser, marks its place in the parse
        /// text as not matched when a row's street differs, and scores 0 once its mark is gone.
        /// </summary>
        class StreetParser : Parser
        {
            public StreetParser(TargetLogic inTarget) : base("STREET", inTarget, 'S', 100, null) { }
            public override double StackElementScore(StackElement inItem, DataRow inRow, ref string CurrentParsedEntry)
            {
                if (!CurrentParsedEntry.Contains("@@S"))
                    return 0;
                // On a different street, the mark is rewritten to @@NOTMATCHED and the row scores
                // 0; a matching row scores 100.
                if (inRow["STREET"].ToString() != inItem.CurrentMatchString)
                {
                    CurrentParsedEntry = CurrentParsedEntry.Replace("@@S", "@@NOTMATCHED");
                    return 0;
                }
                return 100;
            }
        }

        /// <summary>
        /// GetTempFileName creates an empty file, which the SQLLITE connection opens as a new
        /// database. The connection is disposed before File.Delete in finally. The work also
        /// receives the connection string for code that opens its own connection.
        /// </summary>
        static void WithDatabase(Action<DataConnection, string> work)
        {
            string file = Path.GetTempFileName();
            try
            {
                using (DataConnection conn = DataConnection.OpenDatabaseConnection("SQLLITE:Data Source=" + file))
                    work(conn, "SQLLITE:Data Source=" + file);
            }
            finally
            {
                File.Delete(file);
            }
        }

        /// <summary>
        /// Sets both CurrentMatchString and NextParseString to the same text, so a condition sees
        /// the text whichever of the two it reads.
        /// </summary>
        static StackElement Element(string match) { StackElement e = new StackElement(); e.CurrentMatchString = match; e.NextParseString = match; return e; }

        [Fact]
        public void ParseValidationConditionsRejectNumbersAtTheEndsThinWildcardsAndTermsOutOfOrder()
        {
            // A leading 12 and a trailing 4A are rejected, while a trailing A or a leading 1A2
            // passes, so 1A2 is not treated as a number here.
            ParseValidationCondition ends = new CannotStartOrEndWithNumberCondition();
            Assert.False(ends.IsValidEntry(Element("12 HIGH ST")));
            Assert.False(ends.IsValidEntry(Element("HIGH ST 4A")));
            Assert.True(ends.IsValidEntry(Element("HIGH ST A")));
            Assert.True(ends.IsValidEntry(Element("1A2 HIGH ST")));

            // ABC* passes but AB* fails, so three characters before a trailing wildcard are enough
            // and two are not; a leading wildcard also fails.
            ParseValidationCondition wildcard = new MustHaveSufficientWildcardContentValidationCondition();
            Assert.False(wildcard.IsValidEntry(Element("AB*")));
            Assert.False(wildcard.IsValidEntry(Element("*ABC")));
            Assert.True(wildcard.IsValidEntry(Element("ABC*")));

            // With S required before T, @@T then @@S fails and @@S then @@T passes. @@T alone
            // passes, so a missing term is not an order fault.
            ParseValidationCondition order = new TermOrderValidationCondition("S", "T");
            Assert.False(order.IsValidEntry(Element("@@T LEEDS @@S")));
            Assert.True(order.IsValidEntry(Element("@@S HIGH ST @@T")));
            Assert.True(order.IsValidEntry(Element("@@T LEEDS")));

            // THE OLD MILL has three words and a limit of 3 rejects it, so the word count must be
            // below the limit.
            Assert.False(new MustHaveLessThanXWordsCondition(3).IsValidEntry(Element("THE OLD MILL")));
            Assert.False(new CannotEqualAnyString(new string[] { "THE" }).IsValidEntry(Element("THE")));
        }

        [Fact]
        public void PostProcessConditionsFilterScoresAgainstTheBestOrAFixedThreshold()
        {
            // Builds a score column holding 95, 86 and 85, passes null as the second argument, and
            // counts the rows the condition keeps.
            Func<PostProcessCondition, int> remaining = condition =>
            {
                DataTable t = new DataTable();
                t.Columns.Add("___LOCATOR___SCORE___", typeof(double));
                foreach (double score in new double[] { 95, 86, 85 })
                    t.Rows.Add(score);
                return condition.FilterTable(t, null).Rows.Count;
            };
            // Measured from the best score of 95, a step of 10 keeps 86 (9 below) and drops 85 (10
            // below). A threshold of 86 keeps 95 and 86, so a score equal to the threshold passes.
            Assert.Equal(2, remaining(new StepFunctionPostProcessCondition(10)));
            Assert.Equal(2, remaining(new FilterResultsUsingThreshold(86)));
            // The clear-winner condition keeps all three of these scores.
            Assert.Equal(3, remaining(new ClearWinnerPostProcessCondition()));
        }

        [Fact]
        public void LoadersCopyRowsReportingProgressAndRollBackWhenCancelled()
        {
            WithDatabase((conn, _) =>
            {
                conn.ExecuteNonQuery("CREATE TABLE SRC (ID INTEGER)", null);
                // The recursive CTE inserts the IDs 1 to 1500 into SRC.
                conn.ExecuteNonQuery("WITH RECURSIVE N(I) AS (SELECT 1 UNION ALL SELECT I + 1 FROM N WHERE I < 1500) INSERT INTO SRC SELECT I FROM N", null);
                conn.ExecuteNonQuery("CREATE TABLE DST (ID INTEGER)", null);
                FrameworkNotification notify = new FrameworkNotification();
                List<string> progress = new List<string>();
                notify.TaskProgress += (task, count, total) => progress.Add(task.Name + " " + count + "/" + total);
                Loader loader = new Loader(notify);
                DataManipulationTask copy = new DataManipulationTask("COPY", "Copies SRC");

                Assert.Equal(1500, loader.LoadDataBySelect(conn, conn, "SELECT ID FROM SRC", null, "DST", new string[] { "ID" }, 400, 0, new DataType[] { DataType.sqlInt }, copy, ""));
                // With 1500 rows, progress is reported only once: at 1000 rows, with a total of
                // -1.
                Assert.Equal(new string[] { "COPY 1000/-1" }, progress.ToArray());
                Assert.Equal(1500L, Convert.ToInt64(conn.ExecuteScalar("SELECT COUNT(*) FROM DST", null)));

                // With cancel requested before the second load starts, it returns 1. DST still
                // holds 1500 rows, so nothing from the cancelled load stays.
                notify.CancelRequested = true;
                Assert.Equal(1, loader.LoadDataBySelect(conn, conn, "SELECT ID FROM SRC", null, "DST", new string[] { "ID" }, 400, 0, new DataType[] { DataType.sqlInt }, copy, ""));
                Assert.Equal(1500L, Convert.ToInt64(conn.ExecuteScalar("SELECT COUNT(*) FROM DST", null)));
            });
        }

        [Fact]
        public void TheTermTableHoldsEachRowCompressedIntoOneFieldThatExpandsBack()
        {
            WithDatabase((conn, _) =>
            {
                conn.ExecuteNonQuery("CREATE TABLE SRC (ID INTEGER, STREET TEXT, NUM INTEGER, NOTE TEXT)", null);
                conn.ExecuteNonQuery("INSERT INTO SRC VALUES (7, 'MILL ROAD', 12, 'REAR OF 14')", null);
                conn.ExecuteNonQuery("CREATE TABLE TERM (ID INTEGER, BUNDLEREC TEXT)", null);
                // Each row's STREET, NUM and NOTE are packed into the single BUNDLEREC column,
                // using the SqlLite dialect named here.
                DefaultCompressedField compressor = new DefaultCompressedField(new string[] { "STREET", "NUM", "NOTE" },
                    new LocatorColumnType[] { LocatorColumnType.String, LocatorColumnType.Integer, LocatorColumnType.Text }, "BUNDLEREC", "SqlLite");

                // Builds the TERM table from SRC, keeping each row's ID and writing its compressed
                // values to BUNDLEREC.
                new Loader(null).GenericCreateTermTable(conn, conn, 0, "SRC", "TERM", new string[] { "STREET", "NUM", "NOTE" }, compressor, -1, 100, "", null);

                DataTable term = conn.ExecuteDataTable("SELECT ID, BUNDLEREC FROM TERM");
                Assert.Equal(7L, Convert.ToInt64(term.Rows[0]["ID"]));
                // The packed text does not contain ROAD as plain text, so packing is more than
                // joining the values.
                Assert.DoesNotContain("ROAD", (string)term.Rows[0]["BUNDLEREC"]);
                Dictionary<string, object> values = compressor.ExtractFieldValues((string)term.Rows[0]["BUNDLEREC"]);
                Assert.Equal("MILL ROAD", values["STREET"]);
                // ExtractFieldValues restores the column types, so NUM comes back as the int 12,
                // not as text.
                Assert.Equal(12, values["NUM"]);
                Assert.Equal("REAR OF 14", values["NOTE"]);
            });
        }

        [Fact]
        public void ReverseGeocodeCountsEveryRecordAtTheLastLocationBeyondTheOnesFetched()
        {
            WithDatabase((conn, connection) =>
            {
                conn.ExecuteNonQuery("CREATE TABLE PTS (FAMILY_ID TEXT, X REAL, Y REAL)", null);
                // A, B and C share the point 0,0, and D lies at 5,5.
                conn.ExecuteNonQuery("INSERT INTO PTS VALUES ('A', 0, 0), ('B', 0, 0), ('C', 0, 0), ('D', 5, 5)", null);
                PostcodeLocatorProperties properties = new PostcodeLocatorProperties();
                properties.ConnectionString = connection;
                using (PointsTarget target = new PointsTarget())
                {
                    target.Init(properties, null, null, new OperationCancelContext());
                    // Asks for at most one record within 10 m of 0,0, so one row comes back.
                    ReverseGeocodeResult r = target.PerformReverseGeocode(new Point(0, 0), 10, DistanceUnits.Meters, 1);
                    Assert.Equal(1, r.TableData.Rows.Count);
                    // The count is 3 because it covers every record at the last returned location,
                    // not only the one that was fetched.
                    Assert.Equal(3, r.DuplicateLocationsMaximumEnclosingCount);

                    // the next record shares only the last one's Y
                    conn.ExecuteNonQuery("DELETE FROM PTS WHERE X = 0 AND FAMILY_ID <> 'A'", null);
                    // Only A stays at 0,0, and D moves to 5,0, sharing only Y. D is not counted as
                    // a duplicate, so the result is not truncated.
                    conn.ExecuteNonQuery("UPDATE PTS SET Y = 0 WHERE FAMILY_ID = 'D'", null);
                    Assert.False(target.PerformReverseGeocode(new Point(0, 0), 10, DistanceUnits.Meters, 1).DuplicateLocationsTruncated);
                }
            });
        }

        [Fact]
        public void GeocodeOfAPostcodeStoredWithoutCoordinatesFindsNoLocation()
        {
            WithDatabase((conn, connection) =>
            {
                conn.ExecuteNonQuery("CREATE TABLE PTS (FAMILY_ID TEXT, X REAL, Y REAL)", null);
                // The row has an X but a NULL Y.
                conn.ExecuteNonQuery("INSERT INTO PTS VALUES ('ZZ1 1AB', 450030, NULL)", null);
                PostcodeLocatorProperties properties = new PostcodeLocatorProperties();
                properties.ConnectionString = connection;
                using (PointsTarget target = new PointsTarget())
                {
                    target.Init(properties, null, null, new OperationCancelContext());
                    // With no Y, Geocode returns NoMatchNoResult rather than a point.
                    Assert.Equal(GeoCodeResultCodes.NoMatchNoResult, target.Geocode("ZZ1 1AB", false).TypeOfResult);
                }
            });
        }

        [Fact]
        public void DistancesConvertBetweenUnitsThroughTheMetre()
        {
            // Worked values: 1 m is 3.28084 ft to five places, 1 km is 1000 m, 250 cm is 2.5 m and
            // 500 mm is 0.5 m.
            Assert.Equal(3.28084, ReverseGeocoding.ConvertDistanceUnits(1, DistanceUnits.Meters, DistanceUnits.Feet), 5);
            Assert.Equal(1000.0, ReverseGeocoding.ConvertDistanceUnits(1, DistanceUnits.Kilometers, DistanceUnits.Meters), 9);
            Assert.Equal(2.5, ReverseGeocoding.ConvertDistanceUnits(250, DistanceUnits.Centimeters, DistanceUnits.Meters), 9);
            Assert.Equal(0.5, ReverseGeocoding.ConvertDistanceUnits(500, DistanceUnits.Millimeters, DistanceUnits.Meters), 9);
        }

        [Fact]
        public void ParsersFindTheCandidatesOfANumberOrFieldByQueryOrFromCachedRows()
        {
            WithDatabase((conn, connection) =>
            {
                conn.ExecuteNonQuery("CREATE TABLE PIV (ID INTEGER, NUMPATTERN TEXT, STREET TEXT)", null);
                // Rows 1 and 2 hold the number 12 in NUMPATTERN, on MILL LANE and MILL ROAD; row 3
                // holds 14 on MILL ROAD.
                conn.ExecuteNonQuery("INSERT INTO PIV VALUES (1, ',12,12,', 'MILL LANE'), (2, ',12,12,', 'MILL ROAD'), (3, ',14,14,', 'MILL ROAD')", null);
                PostcodeLocatorProperties properties = new PostcodeLocatorProperties();
                properties.ConnectionString = connection;
                using (PointsTarget target = new PointsTarget())
                {
                    target.Init(properties, null, null, new OperationCancelContext());
                    // The number parser looks its candidates up in PIV, keyed by ID, and returns
                    // the ID and STREET columns.
                    NumberFieldParser numbers = new NumberFieldParser(null, "NUM", target, 'N', 100, "PIV", null,
                        new CandidateMatchFieldMapping(new string[0], "ID", "ID", 0, new string[] { "ID", "STREET" }, "ADDRESS", null), 100, null);
                    StackElement root = new StackElement("12 MILL ROAD", "", true, true, null, "", new Parser("ROOT", target, 'R', 0, null));
                    DataTable required = new DataTable();
                    required.Columns.Add("_____LOCATOR___ID");
                    OperationContext context = new OperationContext(TypeOfLocatorOperation.Match, false, "12 MILL ROAD");
                    List<Dictionary<string, object>> found = new List<Dictionary<string, object>>();

                    // Under the root alone, the number 12 finds IDs 1 and 2; the expansion returns
                    // false here.
                    Assert.False(numbers.ExpandItemAsResult(new StackElement("@@N MILL ROAD", "12", true, true, root, "", numbers), context, found, required.Columns));
                    Assert.Equal("1,2", string.Join(",", found.ConvertAll(r => r["_____LOCATOR___ID"])));

                    // under a street, the rows cached for the number alone are each scored from the same parse text
                    StackElement street = new StackElement("@@N @@S", "MILL ROAD", true, true, root, "{NEWPIVOT}.STREET='MILL ROAD'", new StreetParser(target));
                    found.Clear();
                    // Under the street element, the rows cached for 12 are rescored with
                    // StreetParser. Only ID 2 is on MILL ROAD, so only ID 2 remains.
                    Assert.False(numbers.ExpandItemAsResult(new StackElement("@@N @@S", "12", true, true, street, "", numbers), context, found, required.Columns));
                    Assert.Equal("2", string.Join(",", found.ConvertAll(r => r["_____LOCATOR___ID"])));

                    // and so are the rows a town parser cached for its town alone
                    StandardFieldParser towns = new StandardFieldParser(null, "TOWN", target, 'T', "PIV", "LKP", "ID", 0, null, 100, null,
                        new CandidateMatchFieldMapping(new string[0], "ID", "ID", 0, new string[] { "ID", "STREET" }, "ADDRESS", null), null, "ID");
                    towns.CanGetFullResultTable = true;
                    // Seeds the similar-query cache with rows 1 and 2 as the town parser's results
                    // for LEEDS alone, tagged RESULTLOOKUP:.
                    context.SimilarQueryManager.AddSimilarQuery(new StackElement("@@T", "LEEDS", true, true, root, "", towns),
                        conn.ExecuteDataTable("SELECT ID, STREET FROM PIV WHERE ID < 3"), "RESULTLOOKUP:");
                    StackElement town = new StackElement("@@T @@S", "LEEDS", true, true, street, "", towns);
                    town.OverrideScore = 100;
                    found.Clear();
                    // Expanding the town under the street rescores those cached rows, which again
                    // leaves only ID 2.
                    Assert.False(towns.ExpandItemAsResult(town, context, found, required.Columns));
                    Assert.Equal("2", string.Join(",", found.ConvertAll(r => r["_____LOCATOR___ID"])));

                    // all three candidates lie under no condition but the number's own
                    numbers.SetOverVagueQueryCheck(3, new string[] { "FLAT" });
                    // A new OperationContext is used, so no rows cached earlier in this test feed
                    // this expansion; it now returns true.
                    Assert.True(numbers.ExpandItemAsResult(new StackElement("@@N MILL ROAD", "12", true, true, root, "", numbers),
                        new OperationContext(TypeOfLocatorOperation.Match, false, "12 MILL ROAD"), found, required.Columns));
                }
            });
        }

        [Fact]
        public void SettingsValidationExplainsEachFaultOfATableNameOrFolder()
        {
            // ADDRESS_1 has 9 characters, within the limit of 10, and its underscore and digit are
            // allowed. Each fault below gets its own message, and the length message names the
            // limit of 5. A blank name counts as empty.
            Assert.Equal("", SettingsValidation.ValidateTargetTableName("ADDRESS_1", 10));
            Assert.Contains("cannot be null or empty", SettingsValidation.ValidateTargetTableName(" ", 10));
            Assert.Contains("cannot contain space", SettingsValidation.ValidateTargetTableName("MY TABLE", 10));
            Assert.Contains("maximum Table Name length is 5", SettingsValidation.ValidateTargetTableName("ADDRESS", 5));
            Assert.Contains("must not begin with a number", SettingsValidation.ValidateTargetTableName("1ADDRESS", 10));
            Assert.Contains("invalid characters", SettingsValidation.ValidateTargetTableName("ADD-RESS", 10));
            // An existing folder gives an empty string, and a new random folder name gives a does
            // not exist message.
            Assert.Equal("", SettingsValidation.ValidateSourceFolder(Path.GetTempPath()));
            Assert.Contains("does not exist", SettingsValidation.ValidateSourceFolder(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())));
        }

        [Fact]
        public void ConvertersKeepResolutionDefinitionsAndPublishSettingsAsXmlText()
        {
            TypeConverter resolutions = new ResolutionDefinitionTypeConverter();
            // Definitions go to text and back again. One made with only a target and a rank reads
            // back with the condition N/A.
            string text = resolutions.ConvertToString(new List<ResolutionDefinition> { new ResolutionDefinition("POSTCODE", 60), new ResolutionDefinition("STREET", "HAS NUMBER", 80) });
            List<ResolutionDefinition> back = (List<ResolutionDefinition>)resolutions.ConvertFromString(text);
            Assert.Equal("POSTCODE N/A 60|STREET HAS NUMBER 80", string.Join("|", back.ConvertAll(d => d.TargetName + " " + d.Condition + " " + d.Rank)));
            // XML without a Condition attribute reads back with an empty condition rather than
            // N/A.
            Assert.Equal("", ((List<ResolutionDefinition>)resolutions.ConvertFromString("<ResolutionDefinitions><ResolutionDefinition TargetName=\"A\" Rank=\"1\" /></ResolutionDefinitions>"))[0].Condition);
            // Empty text converts to null rather than to an empty list.
            Assert.Null(resolutions.ConvertFromString(""));

            TypeConverter publish = new PublishSettingsTypeConverter();
            PublishSettings settings = new PublishSettings();
            settings.PublishTheme = true;
            settings.SdeFilePath = "/data/themes.sde";
            // The settings go to text and back again, keeping PublishTheme and SdeFilePath.
            PublishSettings read = (PublishSettings)publish.ConvertFromString(publish.ConvertToString(settings));
            Assert.True(read.PublishTheme);
            Assert.Equal("/data/themes.sde", read.SdeFilePath);
            Assert.Null(publish.ConvertFromString(""));
        }

        [Fact]
        public void TheResolutionEditorTakesRanksFrom0To100Only()
        {
            using (ResolutionDefinitionEditorForm form = new ResolutionDefinitionEditorForm(new List<ResolutionDefinition> { new ResolutionDefinition("POSTCODE", 60) }))
            {
                // Show is not modal, so the button clicks below run at once, and the form's state
                // can be checked after each one.
                form.Show();
                DataGridView grid = (DataGridView)form.Controls.Find("ResolutionDefinitionDataGridView", true)[0];
                Button ok = (Button)form.Controls.Find("OKButton", true)[0];
                Assert.NotNull(((PictureBox)form.Controls.Find("pictureBox1", true)[0]).Image);

                // A rank of 101 is refused, so the OK click leaves the form open.
                grid.Rows[0].Cells["Rank"].Value = "101";
                ok.PerformClick();
                Assert.True(form.Visible);

                // A rank of 70 is accepted, so DialogResult becomes OK.
                grid.Rows[0].Cells["Rank"].Value = "70";
                ok.PerformClick();
                Assert.Equal(DialogResult.OK, form.DialogResult);
                // Resolutions is not public, so it is read through reflection to confirm that the
                // edited rank was stored.
                List<ResolutionDefinition> edited = (List<ResolutionDefinition>)typeof(ResolutionDefinitionEditorForm)
                    .GetProperty("Resolutions", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form, null);
                Assert.Equal(70, edited[0].Rank);
            }
        }
    }
}
