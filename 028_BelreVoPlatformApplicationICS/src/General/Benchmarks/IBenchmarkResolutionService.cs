/*
 * Contract for resolving benchmark and ticker names into ResolvedBenchmark results, fetching menu
 * text, and mapping integer widget IDs to benchmark strings through BenchmarkMenus.
 */
using System.Collections.Generic;

namespace BelreVo.Platform.Application.ICS.General.Benchmarks
{
    public interface IBenchmarkResolutionService
    {
        IEnumerable<ResolvedBenchmark> ResolveBenchmarks(List<string> benchmarks, List<string> tickers);
        string FetchBenchmarkMenus(List<string> menus);
        List<string> TranslateWidgetBenchmarkIDs(List<int> itemTickers, BenchmarkMenus menus);
        IEnumerable<ResolvedBenchmark> PredefinedBenchmark(List<string> tickers);
    }
}
