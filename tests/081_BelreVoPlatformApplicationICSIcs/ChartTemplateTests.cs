/*
 * Checks that chart templates survive being written to XML and parsed back, and how older or
 * malformed template XML is read. The first test builds a PriceChartTemplate in memory, serializes
 * it with ToXml and hands the XML text to the shared IcsParser.Instance. The legacy test instead
 * builds old-format XML by hand with Legacy. A second class covers how a template variable's
 * values are edited and how filters read from the same saved text compare.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Application.ICS.General;
using Xunit;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Tests
{
    /// <summary>
    /// Chart templates saved as the templatizer saves them (a template object written out as XML)
    /// and loaded as the application loads them (IcsParser).
    /// </summary>
    public class ChartTemplateTests
    {
        [Fact]
        public void SavedTemplateLoadsBackWithItsTickersSeriesAndSettings()
        {
            var template = new PriceChartTemplate
            {
                ChartType = ChartType.PRICE,
                Version = new Globals.VersionInfo(4, 1, 7),
                EndOfLineLabelMode = EndOfLineLabelsType.LatestValue,
                SyncMode = "Dates",
                PrimaryTickers = new[] { new PrimaryTicker { Ticker = "ACME-US", IsActive = true }, new PrimaryTicker { Ticker = "GLOBEX-US" } },
                IcsVariables = new[]
                {
                    new IcsVariable
                    {
                        Id = "S1", Ticker = "ACME-US", Frequency = "M", EndOfLineLabels = EndOfLineLabelsType.Identifier,
                        Annotations = new[] { new Annotation { AnnotationName = "Earnings", Text = "Q4" } }
                    }
                }
            };
            // Benchmarks are assigned through CompareToTickers rather than in the initializer, so
            // the round trip also covers that nested object.
            template.CompareToTickers.Benchmarks = new[] { new BenchmarkItem { BenchmarkType = "User", BenchmarkValue = "GLOBEX-US", Index = 0 } };

            // IsType fails unless the parser returns the concrete PriceChartTemplate and not just
            // the ChartTemplate base, so the saved chart type must select the subclass on load.
            var loaded = Assert.IsType<PriceChartTemplate>(IcsParser.Instance.ParseTemplate(template.ToXml().OuterXml));

            Assert.Equal(ChartType.PRICE, loaded.ChartType);
            Assert.Equal(new Globals.VersionInfo(4, 1, 7), loaded.Version);
            Assert.Equal(EndOfLineLabelsType.LatestValue, loaded.EndOfLineLabelMode);
            Assert.Equal("Dates", loaded.SyncMode);
            Assert.Equal(new[] { "ACME-US", "GLOBEX-US" }, loaded.PrimaryTickers.Select(p => p.Ticker));
            // The second ticker never set IsActive, so false is its default surviving the round
            // trip.
            Assert.Equal(new[] { true, false }, loaded.PrimaryTickers.Select(p => p.IsActive));
            var series = loaded.IcsVariables.Single();
            Assert.Equal(new[] { "S1", "ACME-US", "M" }, new[] { series.Id, series.Ticker, series.Frequency });
            Assert.Equal(EndOfLineLabelsType.Identifier, series.EndOfLineLabels);
            Assert.Equal("Q4", series.Annotations.Single(a => a.AnnotationName == "Earnings").Text);
            Assert.Equal("GLOBEX-US", loaded.CompareToTickers.Benchmarks.Single(b => b.BenchmarkType == "User").BenchmarkValue);
        }

        /// <summary>
        /// Builds a minimal old-style template. Only the major version number, the chart type and
        /// the variables come from the caller; the minor number is fixed at 0, the revision at 12
        /// and the end-of-line mode at Sideways.
        /// </summary>
        private static string Legacy(string chartType, string major, string variables) =>
            "<FDSChartTemplate><FDSVariables xmlns=\"http://xml.charts.example/schema/active-template/variables/20030317/\"><VersionInfo>" +
            "<VersionMajorNumber xmlns=\"http://xml.charts.example/schema/active-template/version-info/20030317/\">" + major + "</VersionMajorNumber>" +
            "<VersionMinorNumber xmlns=\"http://xml.charts.example/schema/active-template/version-info/20030317/\">0</VersionMinorNumber>" +
            "<VersionRevisionNumber xmlns=\"http://xml.charts.example/schema/active-template/version-info/20030317/\">12</VersionRevisionNumber>" +
            "</VersionInfo></FDSVariables><ICSVariables>" + variables + "</ICSVariables>" +
            "<ICSChartType><Type>" + chartType + "</Type></ICSChartType><ICSChartEndOfLineMode><Mode>Sideways</Mode></ICSChartEndOfLineMode></FDSChartTemplate>";

        [Fact]
        public void OlderTemplatesAreReadInTodaysTerms()
        {
            // Annots holds a semicolon-separated list, so this one legacy variable should yield
            // two annotations.
            var spread = IcsParser.Instance.ParseTemplate(Legacy("Spread", "5", "<Object ID=\"S1\" Annots=\"Split;Dividend\" />"));
            Assert.IsType<SpreadChartTemplate>(spread);
            // The file says major 5, minor 0, revision 12, yet the parser is expected to report
            // 4.1.12 and to map the Sideways mode to EndOfLineLabelsType.None.
            Assert.Equal(new Globals.VersionInfo(4, 1, 12), spread.Version);
            Assert.Equal(EndOfLineLabelsType.None, spread.EndOfLineLabelMode);
            var annotations = spread.IcsVariables.Single().Annotations.ToList();
            Assert.Equal(new[] { "Split", "Dividend" }, annotations.Select(a => a.AnnotationName));
            // Each annotation read from the legacy attribute is expected to carry the Old flag.
            Assert.All(annotations, a => Assert.True(a.Old));

            var unknown = IcsParser.Instance.ParseTemplate(Legacy("Gantt", "4", string.Empty));
            // An unrecognized chart type name yields the plain ChartTemplate base with
            // ChartType.UNKNOWN rather than an error. The exact GetType comparison rules out any
            // subclass.
            Assert.Equal(typeof(ChartTemplate), unknown.GetType());
            Assert.Equal(ChartType.UNKNOWN, unknown.ChartType);

            // Assert.Throws requires exactly FormatException, both for empty text and for XML cut
            // off after its opening tags.
            Assert.Throws<FormatException>(() => IcsParser.Instance.ParseTemplate(string.Empty));
            Assert.Throws<FormatException>(() => IcsParser.Instance.ParseTemplate("<FDSChartTemplate><Header>"));
        }
    }

    /// <summary>
    /// A template variable's values and the chart list filters, as the application edits and
    /// collects them.
    /// </summary>
    public class VariableAndFilterTests
    {
        [Fact]
        public void SettingTheCurrentValueStartsANewVariableAndOverwritesOnlyTheFirstOfSeveralValues()
        {
            var variable = new AlvatecVariable();
            variable.CurrentValue = "5";
            Assert.Equal("5", variable.CurrentValue);

            variable.CurrentValues = new[] { "a", "b" };
            // With two values held, setting CurrentValue replaces only the first and leaves "b" in
            // place.
            variable.CurrentValue = "c";
            Assert.Equal(new[] { "c", "b" }, variable.CurrentValues);
        }

        [Fact]
        public void FiltersReadFromTheSameSavedTextCountOnceInASet()
        {
            const string saved = "SECTOR-|-Sector-|-String = Energy";
            // Two separate Filter objects parsed from the same text must compare equal and hash
            // alike, or the set would keep both.
            var filters = new HashSet<Filter> { Filter.Create(saved), Filter.Create(saved) };
            Assert.Single(filters);
        }
    }
}
