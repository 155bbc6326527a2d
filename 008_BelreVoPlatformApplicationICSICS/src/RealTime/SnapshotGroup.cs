using BelreVo.Interop.EvdaRex;
using System.Collections.Generic;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.RealTime
{
    /// <summary>
    /// A SnapshotGroup is a bundling of executed <see cref="RTSnapshotRequest">RealTime SnapshotRequest</see> and their corresponding responses
    /// </summary>
    public class SnapshotGroup
    {
        /// <summary>
        /// False Invariant - Complexity generator being stupid
        /// </summary>
        private readonly Dictionary<RTSnapshotRequest, RTResult> _resultsByRequest;

        /// <summary>
        /// Default constructor - builds an empty collection
        /// </summary>
        public SnapshotGroup()
        {
            // Requests use the dictionary's default equality for RTSnapshotRequest, so two
            // requests that compare equal share one slot.
            _resultsByRequest = new Dictionary<RTSnapshotRequest, RTResult>();
        }

        /// <returns>an Enumerable of all RealTime Requests</returns>
        public IEnumerable<RTSnapshotRequest> GetAllRequests()
        {
            // Returns the live key view, not a copy; enumerating it while AddRequest or Set runs
            // throws.
            return _resultsByRequest.Keys;
        }

        /// <summary>
        /// Adds a Request that has yet to be executed against RealTime
        /// </summary>
        public void AddRequest(RTSnapshotRequest request)
        {
            // A null value marks a request as not yet answered; re-adding an answered request
            // resets its result to null.
            Contract.Requires(request != null);
            // false : A result found by TryGetValue is able to be null, but the contract doesn't know that
            _resultsByRequest[request] = null; 
        }

        internal SnapshotGroup(IDictionary<RTSnapshotRequest, RTResult> collection)
        {
            Contract.Requires(collection != null);
            // Copies the entries, so later changes to the passed dictionary do not affect this
            // group.
            _resultsByRequest = new Dictionary<RTSnapshotRequest, RTResult>(collection);
        }

        internal void Set(RTSnapshotRequest request, RTResult response)
        {
            Contract.Requires(request != null);
            Contract.Requires(response != null);
            // Overwrites any earlier result, so the last response set wins.
            _resultsByRequest[request] = response;
        }

        /// <summary>
        /// Returns a response if the response was found in the Dictionary, null otherwise
        /// </summary>
        /// <param name="request">The request</param>
        public RTResult GetResponseByRequestOrDefault(RTSnapshotRequest request)
        {
            // Returns null both for an unknown request and for one that was added but not yet
            // answered.
            Contract.Requires(request != null);
            // false : Not taking the request result from the .TryGetValue super important, but the contract doesn't know that result can be null
            _resultsByRequest.TryGetValue(request, out var response);
            return response;
        }
    }
}
