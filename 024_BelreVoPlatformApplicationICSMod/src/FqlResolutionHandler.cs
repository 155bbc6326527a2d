/*
 * Resolves metadata fields for tickers through one batched FQL fetch. SubmitRequests first builds,
 * per ticker, one FqlRequest for each requested field and adds them all to a single FqlGroup,
 * while keeping a ticker-to-field-to-request map. It then executes the whole group once. Finally
 * it uses that map to read each request's result back out of the group, so the request objects
 * themselves are the keys joining both phases.
 */
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Threading;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;

namespace BelreVo.Platform.Application.ICS.Model
{
    internal sealed class FqlResolutionHandler : IResolutionHandler
    {
        /// <summary>
        /// One fetcher per handler instance, reused by every call to SubmitRequests.
        /// </summary>
        private readonly FqlFetcher _fqlFetcher = new FqlFetcher();

        public IDictionary<string, IDictionary<IdResolutionDao.MetadataField, object>> SubmitRequests(
            IEnumerable<ResolutionRequest> requests)
        {
            Contract.Requires(requests!=null);
            var requestTuple = PrepareRequests(requests);
            // The group must be executed before ProcessResults reads from it; no cancellation
            // token is passed.
            _fqlFetcher.Execute(requestTuple.FqlGroup, CancellationToken.None);
            return ProcessResults(requestTuple.FqlGroup, requestTuple.RequestDictionary);
        }

        private static FqlRequest GetFqlRequest(string ticker, IdResolutionDao.MetadataField metadataField)
        {
            // The FQL text comes from the FqlExpression attribute on the enum member.
            var fql = metadataField.GetAttribute<FqlExpression>().FQLCode;

            return new FqlRequest(ticker, fql);
        }

        /// <summary>
        /// Dictionary.Add throws if two requests share a ticker or one request lists a field twice,
        /// so callers must pass distinct tickers and fields.
        /// </summary>
        private static InternalRequestTuple PrepareRequests(IEnumerable<ResolutionRequest> requests)
        {
            var fqlGroup = new FqlGroup();
            var processed = new Dictionary<string, IDictionary<IdResolutionDao.MetadataField, FqlRequest>>();

            foreach (var request in requests)
            {
                var metadataFields = new Dictionary<IdResolutionDao.MetadataField, FqlRequest>();

                foreach (var field in request.MetadataFields)
                {
                    var fqlRequest = GetFqlRequest(request.Ticker, field);

                    metadataFields.Add(field, fqlRequest);

                    fqlGroup.AddRequest(fqlRequest);
                }

                processed.Add(request.Ticker, metadataFields);
            }

            return new InternalRequestTuple { FqlGroup = fqlGroup, RequestDictionary = processed };
        }

        private static IDictionary<string, IDictionary<IdResolutionDao.MetadataField, object>> ProcessResults(
            FqlGroup fqlGroup,
            IEnumerable<KeyValuePair<string, IDictionary<IdResolutionDao.MetadataField, FqlRequest>>> tickerToRequestMap)
        {
            var resultMap = new Dictionary<string, IDictionary<IdResolutionDao.MetadataField, object>>();
            foreach (var tuple in tickerToRequestMap)
            {
                var currentTicker = tuple.Key;
                var innerResultMap = new Dictionary<IdResolutionDao.MetadataField, object>();
                foreach (var mapping in tuple.Value)
                {
                    var field = mapping.Key;
                    var fqlDataReqest = mapping.Value;
                    // Only the first result row is kept; a request with no rows yields the default
                    // value.
                    var result = fqlGroup.GetResult(fqlDataReqest).FirstOrDefault();

                    // Add a row to the result map.
                    innerResultMap.Add(field, result);
                }

                resultMap.Add(currentTicker, innerResultMap);
            }

            return resultMap;
        }

        /// <summary>
        /// Lets PrepareRequests return the group and its lookup map together.
        /// </summary>
        private class InternalRequestTuple
        {
            public FqlGroup FqlGroup { get; set; }
            public IDictionary<string, IDictionary<IdResolutionDao.MetadataField, FqlRequest>> RequestDictionary { get; set; }
        }
    }
}
