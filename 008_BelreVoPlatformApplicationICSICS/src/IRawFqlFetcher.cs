/*
 * Executes initial and data FQL requests, returning each request's result list, optionally
 * bypassing cache.
 */
using System.Collections.Generic;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher {
    public interface IRawFqlFetcher {
        Dictionary<FqlRequest, List<object>> Execute(IEnumerable<FqlRequest> initialRequests, IEnumerable<FqlRequest> dataRequests,
            bool bypassCache);
    }
}
