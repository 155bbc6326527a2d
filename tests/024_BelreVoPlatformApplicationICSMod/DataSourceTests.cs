using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Interop.BelreVoUserInfo;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation;
using BelreVo.Platform.Application.ICS.Model.ChartTypes;
using Xunit;

namespace BelreVo.Platform.Application.ICS.Model.Tests
{
    /// <summary>
    /// A series' end-of-day data filled from the stand-in formula server (stubs/data/fql), as the
    /// data sources do it: a date formula and a value formula per ticker, the dates normalised, the
    /// two vectors paired into points, and a relative series' factor taken where both tickers have
    /// data (the relative data mode). The formulas are given filled in: the data source parameter
    /// that fills them carries WPF colours, which do not load under Mono.
    /// </summary>
    [Collection("Sign-in")]
    public class DataSourceTests : IDisposable
    {
        public DataSourceTests()
        {
            StandInSignIn.SignIn("chartuser", "123456");
        }

        public void Dispose()
        {
            StandInSignIn.SignOut();
        }

        private static List<DataPoint> MonthlyPrices(string ticker, string start)
        {
            var group = new DataRequestGroup();
            var dates = new FqlRequest(ticker, "DATE_YYYYMMDD(" + start + ",20231231,M)");
            var prices = new FqlRequest(ticker, "P_PRICE(" + start + ",20231231,M)");
            group.AddRequest(dates);
            group.AddRequest(prices);
            new FqlFetcher(new DefaultLoggingService()).Execute(group.FqlGroup);

            var dateVector = group.GetResult(dates);
            FqlDataSource.NormalizeDateResultVector(dateVector, DataType.DateTime);
            return DataVectorHelper.GetDataPointList(dateVector, group.GetResult(prices), true).ToList();
        }

        [Fact]
        public void EndOfDayPointsArePairedDatesAndValues()
        {
            var points = MonthlyPrices("ACME-US", "20230101");

            Assert.Equal(12, points.Count);
            Assert.Equal(new DateTime(2023, 1, 31), points[0].X.ValueAs<DateTime>());
            Assert.Equal(106.28, points[0].Y.ValueAs<double>(), 6);
            Assert.Equal(new DateTime(2023, 12, 29), points[11].X.ValueAs<DateTime>());
            Assert.Equal(105.18, points[11].Y.ValueAs<double>(), 6);
        }

        [Fact]
        public void DatesThatAreNoDatesBecomeNaAndTheirPointsAreDropped()
        {
            IList<object> dates = new List<object> { 20230131, "not a date", 20230228 };
            FqlDataSource.NormalizeDateResultVector(dates, DataType.DateTime);
            Assert.Equal(new DateTime(2023, 1, 31), dates[0]);
            Assert.Equal(new DateTime(2023, 2, 28), dates[2]);

            var points = DataVectorHelper.GetDataPointList(dates, new List<object> { 1.0, 2.0, 3.0 }, true).ToList();
            Assert.Equal(new[] { 1.0, 3.0 }, points.Select(p => p.Y.ValueAs<double>()));

            // Only DateTime vectors are converted; a Date vector keeps what the server sent.
            IList<object> untouched = new List<object> { 20230131 };
            FqlDataSource.NormalizeDateResultVector(untouched, DataType.Date);
            Assert.Equal(20230131, untouched[0]);
        }

        [Fact]
        public void RelativeFactorIsTakenOnTheFirstDateBothTickersHave()
        {
            var acme = MonthlyPrices("ACME-US", "20230101");
            var globex = MonthlyPrices("GLOBEX-US", "20230101");

            // GLOBEX relative to ACME, indexed to 100, on 31 January 2023: 36.81 / 106.28 * 100.
            Assert.Equal(36.81 / 106.28 * 100, RelativeTransformation.CalculateRelativeFactor(acme, globex, 100), 6);

            // The relative ticker's data starts a month later: the factor is taken on 28 February.
            var globexLater = MonthlyPrices("GLOBEX-US", "20230201");
            Assert.Equal(40.98 / 117.9 * 100, RelativeTransformation.CalculateRelativeFactor(acme, globexLater, 100), 6);

            // An index value of 0 falls back to the default index value.
            Assert.Equal(36.81 / 106.28 * IndexInfo.DefaultIndexValue(), RelativeTransformation.CalculateRelativeFactor(acme, globex, 0), 6);
        }

        [Fact]
        public void RelativeFactorIsNaWhenTheTickersShareNoDate()
        {
            var acme = MonthlyPrices("ACME-US", "20230101").Take(2).ToList();
            var globexLater = MonthlyPrices("GLOBEX-US", "20230601");

            Assert.Equal((double)BelreVo.Platform.Application.ICS.Utilities.NA.Val, RelativeTransformation.CalculateRelativeFactor(acme, globexLater, 100));
        }
    }
}
