/*
 * Checks small value types and helpers of the general library. It covers equality and hashing of
 * layout, export and format keys, and prefix and best-match lookups in TernarySearchTree. It also
 * covers day-limit parsing and frequency choice, end-of-line label modes, JSON creation
 * converters, and how the chart-type definition collection keeps defaults per key and plot. Each
 * test builds its own objects and needs neither a sign-in nor Excel.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Application.ICS.Batching;
using BelreVo.Platform.Application.ICS.Exporting;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
using BelreVo.Platform.Application.ICS.General.DataViewPlugin;
using BelreVo.Platform.Application.ICS.General.Frequency;
using BelreVo.Platform.Application.ICS.General.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Xunit;

namespace BelreVo.Platform.Application.ICS.Tests
{
    /// <summary>
    /// Value keys, the search tree, frequency limits and JSON converters of the general library.
    /// </summary>
    public class GeneralTests
    {
        [Fact]
        public void EqualValuesFindEachOtherInASetAndDifferentSortKeysStayApart()
        {
            // A fresh instance must be found in a set holding another fresh instance, so these
            // types compare by value, with equal hashes for equal values.
            Assert.Contains(new PageMarginInfo(), new HashSet<PageMarginInfo> { new PageMarginInfo() });
            Assert.Contains(new PageLayoutInfo(), new HashSet<PageLayoutInfo> { new PageLayoutInfo() });
            Assert.Contains(new ExportOptions { OutputFilePath = "a.pdf" }, new HashSet<ExportOptions> { new ExportOptions { OutputFilePath = "a.pdf" } });
            // The argument array is a new array here too, so StringFormat compares its arguments
            // by content.
            Assert.Contains(new StringFormat("{0}", new[] { "x" }), new HashSet<StringFormat> { new StringFormat("{0}", new[] { "x" }) });

            // No comparison number and comparison number 0 sort apart, so they are not equal.
            Assert.NotEqual(new DataViewColumnSortValue(1, 1, null, "Price", false), new DataViewColumnSortValue(1, 1, 0, "Price", false));
        }

        [Fact]
        public void CaseInsensitiveTreeRemovesAndMatchesMixedCaseKeysAndPrefixesKeepToTheirWords()
        {
            var tree = new TernarySearchTree<string>(false);
            tree.Insert("varAB", "1");
            tree.Insert("varAC", "2");

            // A prefix query for varAB returns only that key's value. varAC shares the shorter
            // prefix varA but is not returned.
            Assert.Equal(new[] { "1" }, tree.GetPrefixMatches("varAB").ToArray());
            string best = null;
            int length;
            // Scanning six characters from index 0, the longest key that is a prefix of the text
            // is varAC, so varACx yields 2.
            Assert.True(tree.TryGetBestMatchingValue("varACx", 0, 6, true, out length, ref best));
            Assert.Equal("2", best);
            // Once Remove returns true, the key is no longer found, even when asked for in lower
            // case.
            Assert.True(tree.Remove("varAB"));
            Assert.False(tree.ContainsKey("varab"));
        }

        [Fact]
        public void DayLimitsSplitAtTheLastDigitAndSkipNamesWithoutOne()
        {
            FrequencyLimits limits;
            // Day-limit names are split after their last digit into count and unit, so 1M and 11M
            // become minute settings. daily has no digit and is skipped.
            Assert.True(FrequencyLimits.TryCreateFromJson(
                @"{""Day Limits"":[{""1M"":30},{""11M"":60},{""daily"":90}],""Record Limit"":25000}", out limits));

            FrequencySetting setting;
            // For a 45-day span, the 30-day limit of 1M is too short and the 60 days of 11M is the
            // first that covers it. The minimum valid frequency is therefore eleven minutes.
            Assert.True(limits.TryGetMinimumValidFrequency(new DateSpan(TimeSpan.FromDays(45), true), out setting));
            Assert.Equal(FrequencySetting.GetOrCreate(FrequencyUnit.Minutes, 11), setting);
        }

        [Fact]
        public void LatestValueOnAxisLabelsKeepTheirOwnSide()
        {
            // The first mode is placed on axis 2. A second mode with no axis information is then
            // built and read, and the first mode's labels, taken earlier, must still carry
            // position 1.
            var secondAxis = new SeriesEndOfLineLabelsMode(EndOfLineLabelsType.LatestValueOnAxis, EndOfLineLabelsType.None, false);
            secondAxis.SetAxisInfo(2, false);
            var secondAxisLabels = secondAxis.GetQuickLabelData();

            new SeriesEndOfLineLabelsMode(EndOfLineLabelsType.LatestValueOnAxis, EndOfLineLabelsType.None, false).GetQuickLabelData();

            Assert.Equal("1", secondAxisLabels[SeriesQuickLabelAttribute.Position.GetFdsAttribute()]);
        }

        private class Point
        {
            [JsonProperty("X")] public int X;
        }

        /// <summary>
        /// Create only supplies an empty Point. The round trip below shows that the base converter
        /// fills X from the JSON.
        /// </summary>
        private class PointConverter : JsonCreationConverter<Point>
        {
            protected override Point Create(Type objectType, JObject jObject)
            {
                return new Point();
            }
        }

        [Fact]
        public void CreationConverterWritesAndReadsBackAndANullFrequencyReadsAsNull()
        {
            var json = JsonConvert.SerializeObject(new Point { X = 3 }, new PointConverter());
            Assert.Equal(3, JsonConvert.DeserializeObject<Point>(json, new PointConverter()).X);

            // The JSON literal null reads back as a null FrequencySetting rather than throwing.
            Assert.Null(JsonConvert.DeserializeObject<FrequencySetting>("null", new FrequencyJsonConverter()));
        }

        [Fact]
        public void SeriesDefaultsForKeysWithoutADefinitionLeaveTheDefaultOfOtherKeysAlone()
        {
            // The collection starts from an empty JSON object, so no key has a definition at
            // first.
            var collection = new ChartTypeDefinitionCollection("{}");
            collection.UpdatePlotChartTypeOptionsDefault("FIRST", PlotDefinition.Pure);
            // Series defaults are set for FIRST, which already has a plot default, and for SECOND,
            // which has none. Each ends with exactly one plot definition, and an unknown key
            // reports none.
            collection.UpdateSpecificPlotsSeriesChartTypeOptionsDefaults("FIRST", 1, SeriesDefinition.Pure);
            collection.UpdateSpecificPlotsSeriesChartTypeOptionsDefaults("SECOND", 1, SeriesDefinition.Pure);

            Assert.Single(collection.GetChartTypeDefintion("FIRST").PlotDefinitions);
            Assert.Single(collection.GetChartTypeDefintion("SECOND").PlotDefinitions);
            Assert.Empty(collection.GetChartTypeDefintion("UNKNOWN").PlotDefinitions);
        }

        [Fact]
        public void SeriesDefaultsOfASecondPlotLeaveTheFirstPlotOnItsDefault()
        {
            var collection = new ChartTypeDefinitionCollection("{}");
            // Read before the update, so the assertion can require the very same instance
            // afterwards.
            var firstPlot = collection.GetPlotChartTypeDefinitionOrDefinitionDefault("PRICE", 1);
            var seriesDef = new SeriesDefinition(new SeriesBehavior(), new List<SeriesBehavior>());

            // Updating plot 2's series defaults stores the given SeriesDefinition instance and
            // must not replace the definition of plot 1.
            collection.UpdateSpecificPlotsSeriesChartTypeOptionsDefaults("PRICE", 2, seriesDef);

            Assert.Same(seriesDef, collection.GetSeriesChartTypeDefinitionOrDefinitionDefault("PRICE", 2));
            Assert.Same(firstPlot, collection.GetPlotChartTypeDefinitionOrDefinitionDefault("PRICE", 1));
        }
    }
}
