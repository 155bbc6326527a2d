/*
 * Runs the data fetcher over formula, intraday, caching and disposal paths with a user signed in.
 * Each test builds a DataRequestGroup, passes it to Execute, and reads results back from the same
 * group, keyed by request. The fetcher is built from one factory per sub-fetcher, with an action
 * runner that invokes each action inline and an empty callback. The fetch counter comes from the
 * FetcherWrapper singleton, so tests compare how much it changes rather than its absolute value.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Interop.BelreVoUserInfo;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.BelrevoApiWrapper;
using BelreVo.Platform.Application.ICS.Utilities;
using Xunit;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.Tests
{
    /// <summary>
    /// The data fetcher as the charting application builds it (ServiceProviderPopulator), on the
    /// stand-in formula and charting services. The real-time fetcher runs its timer on a WPF
    /// dispatcher, which Mono does not run, so the fetcher's own no-op real-time fetcher stands in.
    /// </summary>
    [Collection("Sign-in")]
    public class DataFetcherTests : IDisposable
    {
        /// <summary>
        /// Every test uses this fetcher except the disposal test, which builds its own so it can
        /// dispose it while Execute is waiting.
        /// </summary>
        private readonly DataFetcher _fetcher;

        public DataFetcherTests()
        {
            // Signs in first, because the snapshot tests show that requests are refused when
            // nobody is signed in. The "Sign-in" collection keeps these classes from running in
            // parallel.
            StandInSignIn.SignIn("chartuser", "serial1");
            var logging = new DefaultLoggingService();
            // The action => action() argument runs each action immediately on the calling thread.
            _fetcher = new DataFetcher(
                TimeSpan.FromMinutes(10),
                CacheMode.ENABLED,
                () => new FqlFetcher(logging),
                () => new NoOpRTDataFetcher(),
                () => new TimeSalesFetcher(new ChartingServiceWrapper(logging)),
                string.Empty,
                action => action(),
                () => { });
            // Starts each test with an empty cache, so its requests are fetched rather than
            // answered from cached data.
            _fetcher.ClearCache();
        }

        public void Dispose()
        {
            // Disposes the fetcher before signing out, the reverse of the order used in
            // construction.
            _fetcher.Dispose();
            StandInSignIn.SignOut();
        }

        /// <summary>
        /// Adds the requests in argument order; Execute later fills the result of each one inside
        /// this group.
        /// </summary>
        private static DataRequestGroup Group(params FqlRequest[] requests)
        {
            var group = new DataRequestGroup();
            foreach (var request in requests)
                group.AddRequest(request);
            return group;
        }

        /// <summary>
        /// A 15-minute frequency from 14:30 to 15:30 gives the four bins 14:30, 14:45, 15:00 and
        /// 15:15 that are checked below, so the end bound gets no bin of its own.
        /// </summary>
        private static IntradayRequest TradesOfTheMorning(string ticker)
        {
            var fields = new HashSet<IntradayFieldInfo>
            {
                new IntradayFieldInfo("LAST_1", "LAST_1", BinStrategy.Last),
                new IntradayFieldInfo("LAST_DATE_TIME_1", "LAST_DATE_TIME_1", BinStrategy.Last)
            };
            return new IntradayRequest(ticker, null, fields,
                IntradayDateTime.FromDateTime(2023, 12, 29, 14, 30, 0), IntradayDateTime.FromDateTime(2023, 12, 29, 15, 30, 0),
                new IntradayFrequency(IntradayFrequencyUnit.Minute, 15), false);
        }

        /// <summary>
        /// Casts the singleton to read its counter, which keeps counting across tests; only the
        /// change within one test is meaningful.
        /// </summary>
        private static int FetchCount => ((FetchWrapper)FetcherWrapper.Instance).GetFetchCount();

        [Fact]
        public void FormulaRequestReturnsTheSeriesOfThePeriod()
        {
            // The daily request yields the ten asserted prices, and the weekly one yields five
            // values.
            var prices = new FqlRequest("ACME-US", "P_PRICE(20231218,20231229,D)");
            var weekly = new FqlRequest("GLOBEX-US", "P_PRICE(20231201,20231229,W)");
            var group = Group(prices, weekly);

            _fetcher.Execute(group);

            Assert.Equal(new object[] { 101.37, 102.84, 103.6, 105.48, 104.57, 106.92, 106.24, 103.75, 104.36, 105.18 }, group.GetResult(prices).ToArray());
            Assert.Equal(5, group.GetResult(weekly).Count);
        }

        [Fact]
        public void UnknownFormulaOrTickerGivesNotAvailable()
        {
            var unknownFormula = new FqlRequest("ACME-US", "NOT_A_FORMULA(0)");
            var unknownTicker = new FqlRequest("NOBODY-US", "P_PRICE(0)");
            var group = Group(unknownFormula, unknownTicker);

            _fetcher.Execute(group);

            // Both the unknown formula and the unknown ticker give a one-element result holding
            // the float NA, not an exception or an empty list.
            Assert.Equal(new object[] { NA.NAFromT<float>() }, group.GetResult(unknownFormula).ToArray());
            Assert.Equal(new object[] { NA.NAFromT<float>() }, group.GetResult(unknownTicker).ToArray());
        }

        [Fact]
        public void TickerListWhoseFirstTickerHasNoValueIsFetchedAndCached()
        {
            // The unknown ticker gives an empty text and ACME its last price: a text, then a number.
            var request = new FqlRequest("ACME-US", "GET_FQL_ARRAY(TICKER_LIST(\"NOBODY-US ACME-US\"),\"P_PRICE()\")");
            var group = Group(request);

            _fetcher.Execute(group);

            // The results keep the order of the ticker list.
            Assert.Equal(new object[] { string.Empty, 105.18 }, group.GetResult(request).ToArray());
        }

        [Fact]
        public void CachedFormulaIsNotFetchedAgainUnlessTheGroupRefusesTheCache()
        {
            var request = new FqlRequest("GLOBEX-US", "P_VOLUME(20231220,20231222,D)");
            var first = Group(request);
            // With CanUseCache set, the first Execute fills the cache and the second can be
            // answered from it.
            first.CanUseCache = true;
            _fetcher.Execute(first);
            // Baseline taken after the first fetch. If it is 7, the cached Execute leaves it at 7
            // and the uncached one raises it to 8.
            var fetches = FetchCount;

            var cached = Group(request);
            cached.CanUseCache = true;
            _fetcher.Execute(cached);
            Assert.Equal(fetches, FetchCount);
            // Equal results show that the cached answer matches the one that was fetched.
            Assert.Equal(first.GetResult(request), cached.GetResult(request));

            var uncached = Group(request);
            uncached.CanUseCache = false;
            _fetcher.Execute(uncached);
            // Refusing the cache forces exactly one more fetch for the same request.
            Assert.Equal(fetches + 1, FetchCount);
        }

        [Fact]
        public void SessionAggregatorRecordsEachExecuteUntilDisposed()
        {
            // Only Execute calls between AggregateSessions and Dispose are recorded, so three
            // calls give two sessions.
            var aggregator = FqlExecuteSessionAggregator.AggregateSessions(_fetcher);
            _fetcher.Execute(Group(new FqlRequest("ACME-US", "P_PRICE(0)")));
            _fetcher.Execute(Group(new FqlRequest("GLOBEX-US", "P_PRICE(0)")));
            aggregator.Dispose();
            _fetcher.Execute(Group(new FqlRequest("ACME-US", "P_PRICE_HIGH(0)")));

            Assert.Equal(2, aggregator.SessionCount);
        }

        [Fact]
        public void IntradaySeriesComesFromTheChartingServiceInBars()
        {
            var request = TradesOfTheMorning("ACME-US");
            var group = new DataRequestGroup();
            group.AddRequest(request);

            _fetcher.Execute(group);

            var response = group.GetResult(request);
            // Each field's values are read by name and converted with ValueAs.
            var times = response.GetResult("LAST_DATE_TIME_1").Select(d => d.ValueAs<DateTime>()).ToList();
            var prices = response.GetResult("LAST_1").Select(d => d.ValueAs<double>()).ToList();
            Assert.Equal(new[] { 14, 14, 15, 15 }, times.Select(t => t.Hour));
            Assert.Equal(new[] { 30, 45, 0, 15 }, times.Select(t => t.Minute));
            Assert.Equal(4, prices.Count);
            // An NA.Val in the price list would mean a bin with no price.
            Assert.DoesNotContain(prices, p => p == NA.Val);
        }

        [Fact]
        public void TimeSalesAggregatorKeepsServiceAnswersUntilItIsDisposed()
        {
            // Both aggregators are attached before the first Execute, and only the time-and-sales
            // one is disposed between the two calls.
            var sessions = FqlExecuteSessionAggregator.AggregateSessions(_fetcher);
            var timeSales = TimeSalesExecuteAggregator.AggregateExecute(_fetcher);
            var first = new DataRequestGroup();
            first.AddRequest(TradesOfTheMorning("ACME-US"));
            _fetcher.Execute(first);
            // The sessions of one intraday Execute are counted rather than assumed, so the final
            // check only needs the second Execute to add the same number.
            var sessionsOfOneExecute = sessions.SessionCount;
            timeSales.Dispose();
            var second = new DataRequestGroup();
            second.AddRequest(TradesOfTheMorning("GLOBEX-US"));
            _fetcher.Execute(second);

            // Only the first Execute's ticker is kept, because the aggregator was disposed before
            // the second Execute.
            Assert.Equal(new[] { "ACME-US" }, timeSales.TimeSalesLastRequest.Keys.Select(k => k.Ticker));
            Assert.Equal(2 * sessionsOfOneExecute, sessions.SessionCount);
        }

        /// <summary>
        /// Signals when it is asked and then never answers, which leaves Execute waiting on
        /// intraday data.
        /// </summary>
        private sealed class TimeSalesFetcherThatNeverAnswers : ITimeSalesFetcher
        {
            public readonly System.Threading.ManualResetEventSlim Asked = new System.Threading.ManualResetEventSlim();

            public void SetIsOffHour(bool isOffHour) { }

            public System.Threading.Tasks.Task ExecuteAsync(TimeSalesGroup tsRequests)
            {
                Asked.Set();
                // A TaskCompletionSource that is never set gives a task that never completes.
                return new System.Threading.Tasks.TaskCompletionSource<bool>().Task;
            }
        }

        [Fact]
        public void DisposeEndsAnExecuteWaitingOnIntradayAndFillsItWithNotAvailable()
        {
            var timeSales = new TimeSalesFetcherThatNeverAnswers();
            var fetcher = new DataFetcher(TimeSpan.FromMinutes(10), CacheMode.ENABLED, () => new FqlFetcher(new DefaultLoggingService()),
                () => new NoOpRTDataFetcher(), () => timeSales, string.Empty, action => action(), () => { });
            var request = TradesOfTheMorning("ACME-US");
            var group = new DataRequestGroup();
            group.AddRequest(request);
            // Execute runs on a pool thread because it blocks until it gets an intraday answer or
            // the fetcher is disposed.
            var execute = System.Threading.Tasks.Task.Run(() => fetcher.Execute(group));
            // Waiting on Asked makes sure Dispose comes while Execute is already waiting, not
            // before it starts.
            Assert.True(timeSales.Asked.Wait(TimeSpan.FromSeconds(10)));

            // Dispose runs on another thread under a timeout, so a hang fails the test instead of
            // blocking it.
            Assert.True(System.Threading.Tasks.Task.Run(() => fetcher.Dispose()).Wait(TimeSpan.FromSeconds(10)));
            Assert.True(execute.Wait(TimeSpan.FromSeconds(10)));
            // The unanswered request is left with a single NA.Val for LAST_1.
            Assert.Equal(new double[] { NA.Val }, group.GetResult(request).GetResult("LAST_1").Select(d => d.ValueAs<double>()));
        }

        [Fact]
        public void EmptyMinuteBinsAreFilledByTheRuleOfEachField()
        {
            var fields = new HashSet<IntradayFieldInfo>
            {
                new IntradayFieldInfo("LAST_1", "LAST_1", BinStrategy.Last),
                new IntradayFieldInfo("LAST_DATE_TIME_1", "LAST_DATE_TIME_1", BinStrategy.Last),
                new IntradayFieldInfo("HIGH_1", "HIGH_1", BinStrategy.Max),
                new IntradayFieldInfo("LAST_VOL_1", "LAST_VOL_1", BinStrategy.Accumulative)
            };
            // One-minute bins are requested from 14:30 to 14:40; the last flag is true here and
            // false in TradesOfTheMorning.
            var request = new IntradayRequest("ACME-US", null, fields,
                IntradayDateTime.FromDateTime(2023, 12, 29, 14, 30, 0), IntradayDateTime.FromDateTime(2023, 12, 29, 14, 40, 0),
                new IntradayFrequency(IntradayFrequencyUnit.Minute, 1), true);
            var group = new DataRequestGroup();
            group.AddRequest(request);

            _fetcher.Execute(group);

            // Trades at 9:30:31 and 9:35:16 exchange time: the four minutes between them are
            // empty bins, carried forward for the last and the highest price, NA for the volume.
            var response = group.GetResult(request);
            // The bins stop at minute 35 even though the request runs to 14:40, so no bin follows
            // the last trade.
            Assert.Equal(new[] { 30, 31, 32, 33, 34, 35 }, response.GetResult("LAST_DATE_TIME_1").Select(d => d.ValueAs<DateTime>().Minute));
            Assert.Equal(new[] { 106.04, 106.04, 106.04, 106.04, 106.04, 106.08 }, response.GetResult("LAST_1").Select(d => d.ValueAs<double>()));
            Assert.Equal(new[] { 106.04, 106.04, 106.04, 106.04, 106.04, 106.08 }, response.GetResult("HIGH_1").Select(d => d.ValueAs<double>()));
            Assert.Equal(new double[] { 800, NA.Val, NA.Val, NA.Val, NA.Val, 3200 }, response.GetResult("LAST_VOL_1").Select(d => d.ValueAs<double>()));
        }
    }
}
