/*
 * Reads report options from JSON the way the engines do, skipping default values. It then checks
 * the Period and DateSlice values they hold. Periods step with + and -, subtract, render through
 * AsString and AsFDS, and must serialize back to their text. periodFrom snaps to the settings'
 * periodType, and DateSlice parses a count followed by a unit letter.
 */
using BelreVo.QRLib.Data;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Xunit;

namespace QuickReportUI.Tests
{
    /// <summary>
    /// The report options as QRUIAppImpl's engines read them from a command's "reportopt"
    /// ("makeknt", "cours"), and the periods their dialogs step through.
    /// </summary>
    public class ReportOptionTests
    {
        static readonly JsonSerializerSettings AsTheEnginesRead = new JsonSerializerSettings { DefaultValueHandling = DefaultValueHandling.Ignore };

        [Fact]
        public void ACompanyReportReadsItsPeriodsStepsThemAndWritesThemBack()
        {
            var opt = JsonConvert.DeserializeObject<OptCompanyReport>(
                "{\"settings\":{\"periodY\":\"2018\",\"periodH\":\"2018H2\",\"periodQ\":\"2018Q4\"}}", AsTheEnginesRead);

            // Adding one stays within the period's own type and rolls past the year end: a fourth
            // quarter moves to the next year's first, and a second half to the next first half.
            Assert.Equal("2019Q1", (opt.settings.periodQ + 1).AsString());
            Assert.Equal("2019H1", (opt.settings.periodH + 1).AsString());
            Assert.Equal("2017", (opt.settings.periodY - 1).AsString());
            Assert.Equal("2018/4F", opt.settings.periodQ.AsFDS(false));
            // The difference counts periods of the left side's type, here two quarters. A quarter
            // minus a yearly period gives 0.
            Assert.Equal(2, new Period("2019Q1") - new Period("2018Q3"));
            Assert.Equal(0, new Period("2019Q1") - new Period("2018"));

            var written = JObject.Parse(JsonConvert.SerializeObject(opt.settings));
            Assert.Equal("2018H2", (string)written["periodH"]);
            Assert.Equal("2018Q4", (string)written["periodQ"]);
        }

        [Fact]
        public void TheFirstPeriodIsSnappedToTheReportsPeriodTypeAndAnInvalidOneIgnored()
        {
            var settings = new OptCompanyReport.Settings { periodType = PeriodType.eQuarter };

            settings.periodFrom = "2018";
            Assert.Equal("2018Q1", settings.periodFrom);

            // Text that is not a period leaves the snapped value in place.
            settings.periodFrom = "no period";
            Assert.Equal("2018Q1", settings.periodFrom);
        }

        [Fact]
        public void ASeriesAnalysisReadsItsDateSliceAndKeepsItWhenTheTextIsNotTwoLetters()
        {
            var opt = JsonConvert.DeserializeObject<OptSeriesAnalysis>("{\"settings\":{\"dateSlice\":\"3M\"}}", AsTheEnginesRead);
            Assert.Equal(DateSlice.Type.Month, opt.settings.dateSlice.type);
            Assert.Equal(3, opt.settings.dateSlice.nb);
            Assert.Equal("Monthly", opt.settings.dateSlice.description);
            Assert.Equal("3M", (string)JObject.Parse(JsonConvert.SerializeObject(opt.settings))["dateSlice"]);

            Assert.Equal("Weekly", new DateSlice("7D").description);
            var slice = new DateSlice("1Y");
            // '12M' has three characters, not two, so Set refuses it and the slice stays '1Y'.
            Assert.False(slice.Set("12M"));
            Assert.Equal("1Y", slice.AsString());
        }
    }
}
