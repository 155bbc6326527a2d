// Stand-in for the FQL client of the maker's formula service. Fetch evaluates each formula of a
// request list against the data files in stubs/data/fql (FqlEngine) instead of calling a server.
using System;
using System.Collections.Generic;
using System.Threading;

namespace BelreVo.Interop.FQLDLL
{
    public class Client
    {
        private const string RequestKeyMetadataName = "X-DataDirect-Request-Key";
        private static int _requestCounter;

        public string AppName { get; private set; }

        public void SetAppName(string appName)
        {
            AppName = appName;
        }

        public IResponse Fetch(IRequestBase request)
        {
            var list = request as RequestListClass;
            if (list == null)
            {
                return new Response(ResponseStatus.responseStatusBad, new List<IResult>(), new Dictionary<string, string>());
            }

            var engine = new FqlEngine(FqlData.Directory);
            var results = new List<IResult>();
            foreach (var item in list.Items)
            {
                results.Add(engine.Evaluate(item.Key, item.Value));
            }

            var metadata = new Dictionary<string, string>
            {
                { RequestKeyMetadataName, "FQL-" + Interlocked.Increment(ref _requestCounter) }
            };
            return new Response(ResponseStatus.responseStatusGood, results, metadata);
        }
    }

    /// <summary>
    /// Finds stubs/data/fql: BELREVO_STUB_DATA names the data folder, else the first stubs/data
    /// above the running program.
    /// </summary>
    internal static class FqlData
    {
        public static string Directory
        {
            get
            {
                var root = Environment.GetEnvironmentVariable("BELREVO_STUB_DATA");
                if (string.IsNullOrEmpty(root))
                {
                    for (var dir = new System.IO.DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory); dir != null; dir = dir.Parent)
                    {
                        var candidate = System.IO.Path.Combine(dir.FullName, "stubs", "data");
                        if (System.IO.Directory.Exists(candidate))
                        {
                            root = candidate;
                            break;
                        }
                    }
                }
                return System.IO.Path.Combine(root ?? string.Empty, "fql");
            }
        }
    }
}
