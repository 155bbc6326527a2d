// Stand-in for the maker's benchmark resolution service (BenchmarkResolve): a dynamic benchmark
// (say SECTOR) resolves per ticker to the identifiers listed in
// stubs/data/DataService/BenchmarkResolve/benchmarks.csv (benchmark,ticker,resolved; ticker "*"
// for every ticker, resolved ids ';'-separated). REQUESTBMS=b1,b2 with TICKERS=t1,t2 answers one
// row per benchmark and ticker, benchmark by benchmark; LMIDB with TICKERS answers the
// "localmarketindex" rows. A pair with no row resolves to nothing (an empty list).
// Answer: {"result":{"resolvedBMs":[{"benchmark":b,"ticker":t,"resolved":[ids]}, ...]}}.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Newtonsoft.Json.Linq;

namespace BelreVo.Interop.DataService
{
    internal static class BenchmarkService
    {
        public const string ServiceName = "BenchmarkResolve";
        private const string LocalMarketIndex = "localmarketindex";

        public static bool TryAnswer(string dataDirectory, string serviceName, IDictionary<string, string> parameters, out string answer)
        {
            answer = null;
            if (serviceName != ServiceName)
                return false;

            string benchmarks, tickers;
            if (!parameters.TryGetValue("TICKERS", out tickers))
                return false;
            if (parameters.ContainsKey("LMIDB"))
                benchmarks = LocalMarketIndex;
            else if (!parameters.TryGetValue("REQUESTBMS", out benchmarks))
                return false;

            var rows = Rows(Path.Combine(dataDirectory, ServiceName, "benchmarks.csv"));
            var resolved = new JArray();
            foreach (var benchmark in Split(benchmarks))
            {
                foreach (var ticker in Split(tickers))
                {
                    var ids = rows
                        .Where(r => string.Equals(r[0], benchmark, StringComparison.OrdinalIgnoreCase)
                                    && (r[1] == "*" || string.Equals(r[1], ticker, StringComparison.OrdinalIgnoreCase)))
                        .SelectMany(r => r[2].Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
                        .Select(id => id.Trim())
                        .Distinct();
                    resolved.Add(new JObject
                    {
                        { "benchmark", benchmark },
                        { "ticker", ticker },
                        { "resolved", new JArray(ids) },
                    });
                }
            }
            answer = new JObject { { "result", new JObject { { "resolvedBMs", resolved } } } }.ToString(Newtonsoft.Json.Formatting.None);
            return true;
        }

        private static IEnumerable<string> Split(string list)
        {
            return list.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries).Select(s => s.Trim()).Where(s => s.Length > 0);
        }

        private static List<string[]> Rows(string file)
        {
            if (!File.Exists(file))
                return new List<string[]>();
            return File.ReadAllLines(file).Skip(1)
                .Where(line => line.Trim().Length > 0)
                .Select(line => line.Split(','))
                .Where(cells => cells.Length >= 3)
                .Select(cells => cells.Select(c => c.Trim()).ToArray())
                .ToList();
        }
    }
}
