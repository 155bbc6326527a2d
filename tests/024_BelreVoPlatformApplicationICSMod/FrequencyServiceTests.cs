/*
 * Checks the frequency service against a chart behaviour that supports only historical frequencies
 * over a five-day span: daily and automatic settings are expected to pass, intraday ones to fail.
 */
using System;
using System.Linq;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
using BelreVo.Platform.Application.ICS.General.Drawings;
using BelreVo.Platform.Application.ICS.General.Frequency;
using BelreVo.Platform.Application.ICS.Model.Services;
using Xunit;

namespace BelreVo.Platform.Application.ICS.Model.Tests
{
    /// <summary>
    /// The frequency service's check of a frequency against the chart type and its date range.
    /// </summary>
    public class FrequencyServiceTests
    {
        /// <summary>
        /// Returns null for every service type, so the frequency service is given no services
        /// through it.
        /// </summary>
        private sealed class NoServices : IServiceProvider
        {
            public object GetService(Type serviceType) { return null; }
        }

        [Fact]
        public void EndOfDayChartsTakeOnlyEndOfDayFrequencies()
        {
            var service = new FrequencyService(new NoServices());
            // All lists and the label are empty; the one setting given is the supported frequency
            // type, Historical.
            var endOfDayOnly = new ChartBehavior(Enumerable.Empty<string>(), Enumerable.Empty<string>(), Enumerable.Empty<string>(),
                Enumerable.Empty<EndOfLineLabelsType>(), Enumerable.Empty<DrawingTools>(), string.Empty, supportedFrequencyType: FrequencyType.Historical);
            var fiveDays = new DateSpan(TimeSpan.FromDays(5), true);

            Assert.True(service.IsFrequencyValid(FrequencySetting.Daily, fiveDays, endOfDayOnly));
            Assert.True(service.IsFrequencyValid(FrequencySetting.Automatic, fiveDays, endOfDayOnly));
            // Both intraday settings, a fixed five minutes and automatic intraday, are expected to
            // be rejected for this Historical-only behaviour.
            Assert.False(service.IsFrequencyValid(FrequencySetting.GetOrCreate(FrequencyUnit.Minutes, 5), fiveDays, endOfDayOnly));
            Assert.False(service.IsFrequencyValid(FrequencySetting.AutomaticIntraday, fiveDays, endOfDayOnly));
        }
    }
}
