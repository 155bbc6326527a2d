using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Interop.BelreVoUserInfo;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Benchmarks;
using BelreVo.Platform.Application.ICS.Model.Benchmarks;
using BelreVo.Platform.Application.ICS.Model.Services;
using BelreVo.Platform.Application.ICS.Service;
using Xunit;

namespace BelreVo.Platform.Application.ICS.Model.Tests
{
    /// <summary>
    /// Benchmarks and their identifiers: a dynamic benchmark (say the sector index) is resolved for
    /// the chart's ticker by the benchmark resolution service (stand-in:
    /// stubs/data/DataService/BenchmarkResolve), and the identifiers it gives go through the
    /// identifier-resolution widget (stand-in: stubs/data/LorraNexAPI), as the benchmark manager
    /// does before it lists them. The manager's list of identifiers lives in the identifier
    /// widget's selection API, a COM server (ole32), which does not run under Mono.
    /// </summary>
    [Collection("Sign-in")]
    public class BenchmarkTests : IDisposable
    {
        private readonly BenchmarkResolutionService _benchmarks;
        private readonly IWidgetResolution _widget = IDResolutionWrapper.CreateWidgetResolution("US");

        public BenchmarkTests()
        {
            StandInSignIn.SignIn("chartuser", "123456");
            var logging = new DefaultLoggingService();
            _benchmarks = new BenchmarkResolutionService(StartupTimer.None, new IcsServiceTorvozoProtocolFactory(logging), logging);
        }

        public void Dispose()
        {
            StandInSignIn.SignOut();
        }

        /// <summary>What the benchmark manager stores for a dynamic benchmark once resolved.</summary>
        private List<string> Resolve(BenchmarkIdentifierInfo benchmark, string relativeTicker)
        {
            var resolved = _benchmarks.ResolveBenchmarks(new List<string> { benchmark.DynamicID }, new List<string> { relativeTicker }).Single();
            Assert.Equal(benchmark.DynamicID, resolved.DynamicID);
            IEnumerable<string> sanitized;
            benchmark.ResolvedIDs = _widget.PerformWidgetResolve(resolved.ResolvedIDs, false, out sanitized).ToList();
            benchmark.IsResolved = true;
            return benchmark.ResolvedIDs;
        }

        [Fact]
        public void DynamicBenchmarkResolvesForTheChartsTicker()
        {
            var sector = BenchmarkIdentifiersManager.CreateDynamicBenchmark("SECTOR");
            Assert.True(sector.IsDynamic);
            Assert.False(sector.IsResolved);

            Assert.Equal(new[] { "SP50.IT" }, Resolve(sector, "ACME-US"));
            Assert.True(sector.IsResolved);

            // The same benchmark on another ticker resolves again, to that ticker's sector.
            var other = BenchmarkIdentifiersManager.CreateDynamicBenchmark("SECTOR");
            Assert.Equal(new[] { "SP50.ID" }, Resolve(other, "GLOBEX-US"));
        }

        [Fact]
        public void ServiceAnswersEveryBenchmarkForEveryTickerAndTheLocalMarketIndex()
        {
            var resolved = _benchmarks.ResolveBenchmarks(
                new List<string> { "SP50", "SECTOR", BenchmarkResolutionService.LocalMarketIndexId },
                new List<string> { "ACME-US", "GLOBEX-US" }).ToList();

            Assert.Equal(6, resolved.Count);
            var byPair = resolved.ToDictionary(r => r.DynamicID + "/" + r.RelativeID, r => string.Join(",", r.ResolvedIDs));
            Assert.Equal("SP50", byPair["localmarketindex/ACME-US"]);
            Assert.Equal("SP50", byPair["SP50/GLOBEX-US"]);
            Assert.Equal("SP50.IT", byPair["SECTOR/ACME-US"]);
            Assert.Equal("SP50.ID", byPair["SECTOR/GLOBEX-US"]);

            // A benchmark the service does not know resolves to nothing.
            Assert.Empty(_benchmarks.ResolveBenchmarks(new List<string> { "NOSUCH" }, new List<string> { "ACME-US" }).Single().ResolvedIDs);
            // Without a ticker there is nothing to resolve against.
            Assert.Empty(_benchmarks.ResolveBenchmarks(new List<string> { "SP50" }, new List<string>()));
        }

        [Fact]
        public void TickerBenchmarksAreResolvedFromTheStart()
        {
            var ticker = BenchmarkIdentifiersManager.CreateTickerBenchmark("GLOBEX-US");
            Assert.False(ticker.IsDynamic);
            Assert.True(ticker.IsResolved);
            Assert.True(ticker.IsActive);
            Assert.Equal(new[] { "GLOBEX-US" }, ticker.ResolvedIDs);

            // Equal benchmarks are one benchmark when lists are merged.
            Assert.Equal(ticker, BenchmarkIdentifiersManager.CreateTickerBenchmark("GLOBEX-US"));
            Assert.True(BenchmarkIdentifierInfo.AreEqual(new List<BenchmarkIdentifierInfo> { ticker },
                new List<BenchmarkIdentifierInfo> { ticker.Clone() }));
        }

        [Fact]
        public void IdentifiersAreResolvedOnTheHomeExchangeAndNamed()
        {
            IEnumerable<string> sanitized;
            // A bare ticker is looked up on the home exchange; an alias names its entity's ticker.
            Assert.Equal(new[] { "ACME-US", "GLOBEX-US", "SP50" },
                _widget.PerformWidgetResolve(new[] { "acme", "GLBX-US", "SPX" }, true, out sanitized));

            // Unknown identifiers stay as typed when every identifier is asked for, and resolve to
            // nothing otherwise.
            Assert.Equal(new[] { "NOPE" }, _widget.PerformWidgetResolve(new[] { "NOPE" }, true, out sanitized));
            Assert.Equal(new[] { string.Empty }, _widget.PerformWidgetResolve(new[] { "NOPE" }, false, out sanitized));

            var metadata = _widget.FetchIdMetadata(new[] { "ACME-US", "SPX" });
            Assert.Equal("Acme Corporation", metadata["ACME-US"].CompanyName);
            Assert.Equal("SP50", metadata["SPX"].Ticker);
            Assert.Equal("S&P 500 Index", metadata["SPX"].CompanyName);
        }
    }
}
