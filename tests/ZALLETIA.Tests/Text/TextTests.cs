/*
 * Checks text helpers: abbreviation sets loaded from XML files or nodes and the variations they
 * generate, string cleaning, word counting and fuzzy similarity, CSV header and row splitting with
 * a quote qualifier, and enrichments that strip prefixes and suffixes and substitute words per
 * field. Each test builds its own inputs, writing XML to temporary files where a loader takes a
 * path.
 */
using System.IO;
using System.Linq;
using System.Xml;
using Xunit;
using ZALLETIA.LocatorHub.Framework.Text;

namespace ZALLETIA.Tests.Text
{
    public class AbbreviationsTests
    {
        [Fact]
        public void ExpandsEveryMixOfFullAndShortWordsFromAnAbbrevsFile()
        {
            string path = Path.GetTempFileName();
            // Each A element maps every comma-separated from word to its to word, so this file
            // yields three abbreviations: STREET and SAINT to ST, ROAD to RD.
            File.WriteAllText(path, "<ABBREVS><A to=\"ST\" from=\"STREET,SAINT\"/><A to=\"RD\" from=\"ROAD\"/></ABBREVS>");
            var abbrevs = new Abbreviations(path);

            // SAINT and ROAD each have a short form and JAMES has none, so 2 × 2 = 4 variations
            // come back, the unchanged input first.
            var variations = abbrevs.GenerateSubstitutedVariations("SAINT JAMES ROAD");

            Assert.Equal(3, abbrevs.Count());
            Assert.Equal("SAINT JAMES ROAD", variations[0]);
            // The variations are sorted before comparing because only the first position is fixed.
            Assert.Equal(new[] { "SAINT JAMES RD", "SAINT JAMES ROAD", "ST JAMES RD", "ST JAMES ROAD" },
                variations.OrderBy(v => v).ToArray());
        }

        [Fact]
        public void SavedAbbreviationsLoadBackFromFileAndFromANode()
        {
            var abbrevs = new Abbreviations();
            abbrevs.Add(new Abbreviation("ST", "STREET"));
            // Two abbreviations may share one short form.
            abbrevs.Add(new Abbreviation("ST", "SAINT"));
            string path = Path.GetTempFileName();
            abbrevs.Save(path);

            var fromFile = new Abbreviations(path);
            var doc = new XmlDocument();
            doc.Load(path);
            // Loading from the saved file and from its document element must give the same set.
            var fromNode = new Abbreviations(doc.DocumentElement);

            foreach (var loaded in new[] { fromFile, fromNode })
            {
                Assert.Equal(2, loaded.Count());
                Assert.Contains("ST AVENUE", loaded.GenerateSubstitutedVariations("STREET AVENUE"));
            }
        }
    }

    public class TextAlgorithmTests
    {
        [Fact]
        public void CleanFormUppercasesDropsApostrophesAndCollapsesSeparators()
        {
            // Apostrophes are removed without splitting the word, while commas, brackets and
            // hyphens become separators; runs of spaces collapse, ends are trimmed and letters
            // upper-cased.
            Assert.Equal("ONEILS FLAT 3A HIGH ST", TextAlgorithm.CleanForm("  O'Neil's  flat, (3a) high-st "));
        }

        [Fact]
        public void WordCountCountsSpaceSeparatedWords()
        {
            // Only words count: blank input gives 0, and leading or trailing spaces add nothing.
            Assert.Equal(0, TextAlgorithm.WordCount("   "));
            Assert.Equal(3, TextAlgorithm.WordCount(" 10 Downing Street "));
        }

        [Fact]
        public void FuzzyVariationsAndSimilarityRankCloseSpellings()
        {
            var variations = TextAlgorithm.GetFuzzyVariations("SMITH");
            Assert.NotEmpty(variations);
            // Identical strings score 100; beyond that the test relies only on a one-letter
            // misspelling scoring above an unrelated string.
            Assert.Equal(100.0, TextAlgorithm.StringSimilarity("HIGH STREET", "HIGH STREET"));
            Assert.True(TextAlgorithm.StringSimilarity("HIGH STREET", "HIGH STRET")
                        > TextAlgorithm.StringSimilarity("HIGH STREET", "LOW ROAD"));
        }
    }

    public class CsvTests
    {
        [Fact]
        public void HeaderNamesAreTrimmedAndUpperCased()
        {
            var reader = new StreamReader(new MemoryStream(System.Text.Encoding.UTF8.GetBytes(" id ,\"post code\",town\r\n1,2,3\r\n")));
            // Header names lose surrounding spaces and their quotes, and are upper-cased.
            Assert.Equal(new[] { "ID", "POST CODE", "TOWN" }, CSV.ExtractColumnNames(reader, "\"", ","));
        }

        [Fact]
        public void QuotedFieldsKeepTheirSeparatorsAndEveryCharacter()
        {
            Assert.Equal(new[] { "a", "b,c", "d" }, CSV.ExtractRowColumnValues("a,\"b,c\",d", "\"", ","));
            Assert.Equal(new[] { "12", "x", "HIGH ST, LONDON" }, CSV.ExtractRowColumnValues("12,x,\"HIGH ST, LONDON\"", "\"", ","));
            // A qualifier may start inside a field: 12"B, HIGH ST" joins to 12B, HIGH ST, with its
            // comma kept and the quotes dropped.
            Assert.Equal(new[] { "1", "12B, HIGH ST", "x" }, CSV.ExtractRowColumnValues("1,12\"B, HIGH ST\",x", "\"", ","));
        }

        [Fact]
        public void DoubledQuotesInsideAQuotedFieldAreKeptAsOneQuote()
        {
            // Inside a qualified field a doubled quote yields one quote, and the spaces round the
            // comma are kept.
            Assert.Equal(new[] { "a", "he said \"hi\" , ok", "b" }, CSV.ExtractRowColumnValues("a,\"he said \"\"hi\"\" , ok\",b", "\"", ","));
        }

        [Fact]
        public void AnUnclosedQualifierFailsTheRow()
        {
            // A qualifier left open to the end of the row throws instead of returning a partial
            // row.
            Assert.ThrowsAny<System.Exception>(() => CSV.ExtractRowColumnValues("a,\"b,c", "\"", ","));
        }
    }
}

namespace ZALLETIA.Tests.Text
{
    public class DataEnrichmentsTests
    {
        /// <summary>
        /// THE is stripped as a prefix and LTD as a suffix, and SAINT is replaced by ST only in the
        /// NAME field.
        /// </summary>
        const string Enrichments = "<ENRICHMENTS><PREFIX VALUE=\"THE\"/><SUFFIX VALUE=\"LTD\"/>" +
            "<SUBSTITUTE VALUE=\"SAINT\" REPLACE=\"ST\" FIELD=\"NAME\"/></ENRICHMENTS>";

        [Fact]
        public void PrefixesSuffixesAndFieldSubstitutionsFromAnEnrichmentsFile()
        {
            string path = Path.GetTempFileName();
            File.WriteAllText(path, Enrichments);
            var enrichments = new DataEnrichments(path);

            // The input is trimmed and kept first; the values also hold the forms without the
            // prefix, without the suffix, without both, and with the substitution applied.
            var values = enrichments.GenerateEnrichedValues(" THE SAINT MARY LTD ", "NAME");

            Assert.Equal("THE SAINT MARY LTD", values[0]);
            Assert.Contains("SAINT MARY LTD", values);
            Assert.Contains("THE SAINT MARY", values);
            Assert.Contains("SAINT MARY", values);
            Assert.Contains("ST MARY", values);
        }

        [Fact]
        public void SubstitutionsApplyOnlyToTheirFieldAndWholeWords()
        {
            var doc = new XmlDocument();
            doc.LoadXml(Enrichments);
            var enrichments = new DataEnrichments(doc.DocumentElement);

            // For the TOWN field no substitution is made, and THEATRE keeps its THE because only
            // whole words are stripped, leaving the input as the only value.
            Assert.DoesNotContain("ST MARY", enrichments.GenerateEnrichedValues("SAINT MARY", "TOWN"));
            Assert.Equal(new[] { "THEATRE ROYAL" }, enrichments.GenerateEnrichedValues("THEATRE ROYAL", "NAME").ToArray());
        }
    }
}
