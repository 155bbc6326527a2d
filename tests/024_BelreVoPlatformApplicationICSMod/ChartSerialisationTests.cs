/*
 * Tests for saving and reading back charts and their parts: the active chart document with its
 * styleset and reference data, chart document copies, chart list items, data item definitions,
 * context-relative dates in JSON and data contracts, UTC drawing dates, and trendline and text box
 * drawings. Most tests build a value, serialise it with the converter the model uses, read it back
 * and compare. The static constructor puts KeyPreferences into SwpEnumExtensions' private static
 * field before any test runs, so date enums get their names from resource keys without loading the
 * model's own preferences.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.Drawings;
using BelreVo.Platform.Application.ICS.Model.Serialization;
using BelreVo.Platform.Application.ICS.Model.SystemWidePreferences;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Xunit;

namespace BelreVo.Platform.Application.ICS.Model.Tests
{
    /// <summary>
    /// The chart's serialisation: the active chart document (the chart, its styleset and reference
    /// data) as the application saves it, chart lists, and the data definitions saved with series.
    /// </summary>
    public class ChartSerialisationTests
    {
        /// <summary>
        /// One minimal template shared by the built chart and the assertions, so round trips can be
        /// checked by exact string comparison.
        /// </summary>
        private const string Template = "<ALVATECChartTemplate><ChartType>Price</ChartType></ALVATECChartTemplate>";

        private static ChartDocument PriceChart()
        {
            // FilePathInfo.Empty leaves the chart without a file; DrawingTools is JSON text keyed
            // by ticker with an empty drawing list, stored as a string.
            var doc = new ChartDocument(new DocumentInfo(FilePathInfo.Empty) { Owner = "chartuser", Description = "ACME price" })
            {
                ChartType = ChartType.PRICE,
                Template = Template,
                DrawingTools = "{\"ACME-US\":[]}",
            };
            return doc;
        }

        [Fact]
        public void ActiveChartDocumentRoundTripsWithItsStylesetAndReferenceData()
        {
            var styleset = new StylesetDocument { StylesetXml = "<Styleset Name=\"Dark\" />" };
            // Reference data is a semicolon-separated ticker list here, kept as given and compared
            // as the same string after the round trip.
            var active = new ActiveChartDocument(PriceChart(), styleset, "ACME-US;GLOBEX-US");

            string json = ActiveChartDocument.Serialize(active);

            // The chart's own fields sit at the top; the active-chart information is nested in it.
            var parsed = JObject.Parse(json);
            // Reading the JSON by key fixes the saved layout, not just round-trip equality:
            // Template at the top level, Version inside ActiveChartInfo.
            Assert.Equal(Template, (string)parsed["Template"]);
            Assert.Equal(2, (int)parsed["ActiveChartInfo"]["Version"]);

            // Deserialize rebuilds chart, styleset and reference data, so each part is checked
            // separately below.
            var back = ActiveChartDocument.Deserialize(json);
            Assert.Equal(ChartType.PRICE, back.Chart.ChartType);
            Assert.Equal(Template, back.Chart.Template);
            Assert.Equal("{\"ACME-US\":[]}", back.Chart.DrawingTools);
            Assert.Equal("<Styleset Name=\"Dark\" />", back.Styleset.StylesetXml);
            Assert.Equal("ACME-US;GLOBEX-US", back.ReferenceData);
        }

        [Fact]
        public void ChartDocumentCopiesKeepTheChartButTakeTheNewFile()
        {
            var original = PriceChart();
            FilePathInfo path;
            Assert.True(GuiPath.TryParseFilePathInfo("Client:/charts/acme.ICS_CHART", out path));
            // CopyDocument takes the new DocumentInfo in place of the source's, so the copy points
            // at the parsed client path while keeping the chart's settings.
            var copy = ChartDocument.CopyDocument(original, new DocumentInfo(path));

            Assert.Equal(original.Template, copy.Template);
            Assert.Equal(original.ChartType, copy.ChartType);
            Assert.Equal(path, copy.DocumentInfo.GuiFilePathInfo);
            // NotSame shows the features are a separate object, so editing the copy's features
            // cannot change the source chart.
            Assert.NotSame(original.FeatureCollection, copy.FeatureCollection);

            // Json.NET's default serialisation of the copy must still be readable by FromJson,
            // with the same format version.
            var back = ChartDocument.FromJson(JsonConvert.SerializeObject(copy));
            Assert.Equal(copy.FormatVersion, back.FormatVersion);
            Assert.Equal(ChartType.PRICE, back.ChartType);
        }

        [Fact]
        public void ChartListItemsKeepTheirGroupsAndChartsInOrder()
        {
            // The chart list's own document carries WPF print options (not under Mono); its items
            // go through the same converter on their own.
            IEnumerable<ChartlistInternalItem> items = new List<ChartlistInternalItem>
            {
                new ChartlistInternalChart { SerializedNameInFile = "acme" },
                new ChartlistInternalGroup("Peers")
                {
                    Children = new List<ChartlistInternalItem>
                    {
                        new ChartlistInternalChart { SerializedNameInFile = "globex" },
                    },
                },
            };
            // The same converter instance is passed both ways; on reading it decides whether each
            // item becomes a chart or a group.
            var converter = new ChartlistInternalItemListJsonConverter();

            string json = JsonConvert.SerializeObject(items, converter);
            var back = JsonConvert.DeserializeObject<IEnumerable<ChartlistInternalItem>>(json, converter).ToList();

            Assert.Equal(2, back.Count);
            Assert.Equal("acme", Assert.IsType<ChartlistInternalChart>(back[0]).SerializedNameInFile);
            // Order and nesting both survive: the chart first, then the group, whose constructor
            // name comes back as its SerializedNameInFile, holding its single child chart.
            var group = Assert.IsType<ChartlistInternalGroup>(back[1]);
            Assert.Equal("Peers", group.SerializedNameInFile);
            Assert.Equal("globex", Assert.IsType<ChartlistInternalChart>(group.Children.Single()).SerializedNameInFile);
        }

        [Fact]
        public void DataItemDefinitionsAreReadBackByTheirKind()
        {
            // Date and price FQL formulas with a five-minute span, real-time fields, no intraday
            // part and date and float types; Assert.Equal below compares the whole definition
            // through the type's own equality.
            var definition = new DataItemDefinition(
                "Price",
                new FqlDataItemDefinitions("DATE_YYYYMMDD(varSD,varED,varFRQ)", "P_PRICE(varSD,varED,varFRQ)", TimeSpan.FromMinutes(5)),
                new RealTimeDataItemDefinitions("DATE", "LAST_1"),
                IntradayDataItemDefinitions.Empty,
                new DataTypes(DataType.Date, DataType.Float),
                needsTicker: true);

            // A series saves its definition inside a DefinitionInfo, read back by the definition's kind.
            string json = JsonConvert.SerializeObject(new DefinitionInfo(definition));
            // Json.NET builds the DefinitionInfo, whose Definition must come back as the concrete
            // kind that was written.
            var back = JsonConvert.DeserializeObject<DefinitionInfo>(json);

            // IsType fails unless exactly DataItemDefinition comes back, not a base type or
            // another kind.
            var read = Assert.IsType<DataItemDefinition>(back.Definition);
            Assert.Equal(definition, read);
            Assert.Equal("P_PRICE(varSD,varED,varFRQ)", read.FqlDataItem.Y.FqlCode);
            Assert.True(read.IsFqlValid);

            // Files of 2.72 and older carry no kind: they are read as plain definitions.
            var legacy = JObject.Parse(json);
            ((JObject)legacy["Definition"]).Remove("DataItemDefinitionType");
            // Removing the field from the parsed JSON recreates that older shape without needing a
            // stored file.
            Assert.Equal(definition, JsonConvert.DeserializeObject<DefinitionInfo>(legacy.ToString()).Definition);
        }

        /// <summary>
        /// Names the dates' enum values by their resource keys. The model composes its own
        /// preferences over its whole assembly, whose WPF types Mono cannot load.
        /// </summary>
        private sealed class KeyPreferences : ISystemWidePreferences
        {
            public CultureInfo UserCulture { get { return CultureInfo.InvariantCulture; } }
            public string UserLanguage { get { return "en"; } }
            /// <summary>
            /// Invariant culture, a fixed language and the key echoed back keep enum naming the
            /// same whatever the machine's settings.
            /// </summary>
            public string GetStringBasedOnUserLanguage(Type resourceType, string resourceKey) { return resourceKey; }
        }

        static ChartSerialisationTests()
        {
            // Reflection writes the private static field once, before the first test in the class;
            // if the field were renamed, GetField would return null, SetValue would throw, and
            // every test here would fail to initialise.
            typeof(SwpEnumExtensions).GetField("_systemWidePreferences", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, new KeyPreferences());
        }

        [Fact]
        public void SeriesDatesAreReadBackFromTheirSavedForm()
        {
            var converter = new ContextRelativeDateConverter();

            // The saved form pairs the FQL text with the enum name; the latest date carries a null
            // FQL.
            var yearAgo = JsonConvert.DeserializeObject<ContextRelativeDate>("{\"FQL\":\"0/0/-1\",\"CRDEnum\":\"OneYearAgo\"}", converter);
            var latest = JsonConvert.DeserializeObject<ContextRelativeDate>("{\"FQL\":null,\"CRDEnum\":\"Latest\"}", converter);

            Assert.Equal(ContextRelativeDateEnum.OneYearAgo, yearAgo.DateEnum);
            // The FQL text is kept exactly as written and returned unchanged by
            // GetFqlCompliantString.
            Assert.Equal("0/0/-1", yearAgo.GetFqlCompliantString());
            // Equality with a freshly built Latest date shows the enum name alone is enough to
            // rebuild it.
            Assert.Equal(new ContextRelativeDate(ContextRelativeDateEnum.Latest), latest);
        }

        [Fact]
        public void DatesReadThroughTheirDataContractEqualTheDatesWritten()
        {
            var serializer = new DataContractSerializer(typeof(ContextRelativeDate));
            // One date built from an enum value and one from a date string, both written and read
            // by the same serializer.
            foreach (var date in new[] { new ContextRelativeDate(ContextRelativeDateEnum.Latest), new ContextRelativeDate("20230630") })
            {
                var stream = new MemoryStream();
                serializer.WriteObject(stream, date);
                // ReadObject reads from the current position, so the stream is rewound after
                // writing.
                stream.Position = 0;
                var back = (ContextRelativeDate)serializer.ReadObject(stream);

                Assert.Equal(date, back);
                Assert.Equal(date.ToString(), back.ToString());
                // Hash codes must match too, so a read-back date finds the same dictionary entry
                // as the written one.
                Assert.Equal(date.GetHashCode(), back.GetHashCode());
                // Neither date reports a fixed time after reading, including the one built from a
                // date string.
                Assert.False(back.IsFixedTime);
            }
        }

        [Fact]
        public void DrawingDatesAreSavedInUtc()
        {
            // The value already has Utc kind, so the converter writes it unshifted in round-trip
            // form with seven fractional digits and a trailing Z.
            var local = new DateTime(2023, 6, 30, 16, 0, 0, DateTimeKind.Utc);
            var converter = new BelreVo.Platform.Application.ICS.General.Serialization.DateTimeUtcJsonConverter();

            string json = JsonConvert.SerializeObject(local, converter);
            Assert.Equal("\"2023-06-30T16:00:00.0000000Z\"", json);

            var back = JsonConvert.DeserializeObject<DateTime>(json, converter);
            Assert.Equal(local, back);
            // Kind must come back as Utc rather than Local or Unspecified, so comparisons with
            // other UTC drawing times stay exact.
            Assert.Equal(DateTimeKind.Utc, back.Kind);
        }

        [Fact]
        public void CopiedTrendlinePointsKeepTheDateTimeType()
        {
            var original = new TrendlineData();
            // DateTime is set before the points so the copy has a non-default date type to carry
            // over.
            original.SetDateDataType(DataType.DateTime);
            original.UtcFirstDateTime = new DateTime(2023, 6, 30, 14, 30, 0, DateTimeKind.Utc);
            original.UtcSecondDateTime = new DateTime(2023, 6, 30, 16, 0, 0, DateTimeKind.Utc);

            var copy = new TrendlineData(original);

            // Both points are saved with the date type the copy reports, not the default Date.
            var points = copy.GetConfigurationOptions().Select(option => option.Value).OfType<DataPointWithDataTypes>().ToList();
            // Both trendline points appear among the configuration options as
            // DataPointWithDataTypes, and each must carry DateTime as its X type.
            Assert.Equal(2, points.Count);
            Assert.All(points, point => Assert.Equal(DataType.DateTime, point.X.Type));
            Assert.Equal(DataType.DateTime, copy.GetDateDataType());
        }

        [Fact]
        public void CopiedTrendlinesKeepTheirOneSidedExtension()
        {
            var original = new TrendlineData { StretchDirection = ExtendLineDirection.Left };

            // Left extends the line one way only; the copy constructor must carry StretchDirection
            // over rather than leave its default.
            Assert.Equal(ExtendLineDirection.Left, new TrendlineData(original).StretchDirection);
        }

        [Fact]
        public void TrendlinesPinnedToDifferentSeriesAreDifferentDrawings()
        {
            // Each call gives a trendline with the same dates and values, so two drawings differ
            // only in PinnedSeries.
            Func<string, TrendlineData> pinnedTo = series => new TrendlineData
            {
                PinnedSeries = series,
                UtcFirstDateTime = new DateTime(2023, 6, 1, 0, 0, 0, DateTimeKind.Utc),
                UtcSecondDateTime = new DateTime(2023, 6, 30, 0, 0, 0, DateTimeKind.Utc),
                FirstValue = 36.81,
                SecondValue = 40.98,
            };
            var onPrice = pinnedTo("Price");
            var onVolume = pinnedTo("Volume");

            // Loading matches drawings by equality, so one pinned elsewhere must not stand for the other.
            Assert.True(onPrice.IsEqualTo(pinnedTo("Price")));
            // IsEqualTo must take PinnedSeries into account; otherwise the drawing on Volume would
            // count as equal to the one on Price.
            Assert.False(onPrice.IsEqualTo(onVolume));
        }

        [Fact]
        public void TextBoxesReadWithANullTextHaveAnEmptyText()
        {
            var textBox = JObject.Parse(DrawingDataJsonConverter.Serialize(new TextBoxData()));
            var seriesTextBox = JObject.Parse(DrawingDataJsonConverter.Serialize(new SeriesTextBoxDrawingData()));
            // Setting TEXT to JSON null gives the shape of a saved drawing that has no text.
            textBox["TEXT"] = null;
            seriesTextBox["TEXT"] = null;

            // Deserialize is asked for the base type and must pick the concrete drawing from the
            // JSON; the casts throw if it picks another.
            var textBoxBack = (TextBoxData)DrawingDataJsonConverter.Deserialize<BaseDrawingData>(textBox.ToString());
            var seriesTextBoxBack = (SeriesTextBoxDrawingData)DrawingDataJsonConverter.Deserialize<BaseDrawingData>(seriesTextBox.ToString());

            // Drawings are told apart by their data id, which hashes the text.
            Assert.Equal(string.Empty, textBoxBack.Text);
            // GetDataId is called only to show it does not throw once the null text has become
            // empty.
            textBoxBack.GetDataId();
            Assert.Equal(string.Empty, seriesTextBoxBack.Text);
            seriesTextBoxBack.GetDataId();
        }
    }
}
