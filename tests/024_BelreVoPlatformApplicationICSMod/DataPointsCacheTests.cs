using System;
using System.Linq;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource;
using Xunit;

namespace BelreVo.Platform.Application.ICS.Model.Tests
{
    /// <summary>
    /// Real-time ticks of a series and of its transformed series, cached until every one of them
    /// has points for the same dates, then handed out together.
    /// </summary>
    public class DataPointsCacheTests
    {
        private static DataPoint Tick(int day, double value)
        {
            return new DataPoint(new DateTime(2023, 3, day), value);
        }

        [Fact]
        public void TicksFromTheFirstCommonDateOnAreHandedOutWhenThePrimaryHasNoTickOnIt()
        {
            var cache = new DataPointsCache(new[] { "Value", "Average" });
            cache.AddDataPoints("Value", new[] { Tick(1, 10), Tick(3, 12), Tick(4, 13) });
            cache.AddDataPoints("Average", new[] { Tick(2, 10.5), Tick(3, 11), Tick(4, 12) });

            Assert.True(cache.TryGetDataPoints(out var points));

            var days = new[] { new DateTime(2023, 3, 3), new DateTime(2023, 3, 4) };
            Assert.Equal(days, points["Value"].Select(p => p.X.ValueAs<DateTime>()));
            Assert.Equal(new[] { 12.0, 13.0 }, points["Value"].Select(p => p.Y.ValueAs<double>()));
            Assert.Equal(new[] { 11.0, 12.0 }, points["Average"].Select(p => p.Y.ValueAs<double>()));
        }
    }
}
