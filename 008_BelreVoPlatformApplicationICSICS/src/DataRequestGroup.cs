namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;

    /// <summary>
    /// Combines an <see cref="FqlGroup"/> and an <see cref="IntradayGroup"/> into one group of data requests.
    /// </summary>
    public class DataRequestGroup : IDataRequestGroup
    {
        /// <summary> The FQL requests of this group. </summary>
        public readonly FqlGroup FqlGroup;

        /// <summary> The intraday requests of this group. </summary>
        public readonly IntradayGroup IntradayGroup;

        /// <summary> Sets whether both contained groups may use cached data. </summary>
        public bool CanUseCache
        {
            // Write-only: setting it overwrites the cache flag on both groups.
            set
            {
                this.FqlGroup.CanUseCache = value;
                this.IntradayGroup.CanUseCache = value;
            }
        }

        /// <summary> Creates a group with an empty <see cref="FqlGroup"/> and an empty <see cref="IntradayGroup"/>. </summary>
        public DataRequestGroup()
        {
            this.FqlGroup = new FqlGroup();
            this.IntradayGroup = new IntradayGroup();
        }

        /// <summary> Creates a group from the given groups. </summary>
        /// <param name="fql"> The FQL requests. </param>
        /// <param name="ig"> The intraday requests. </param>
        public DataRequestGroup(FqlGroup fql, IntradayGroup ig)
        {
            Contract.Requires(fql != null);
            Contract.Requires(ig != null);

            // Both groups are kept by reference, so changes through either path are shared.
            this.FqlGroup = fql;
            this.IntradayGroup = ig;
        }

        /// <summary> Adds the given <see cref="FqlRequest"/> to the <see cref="FqlGroup"/>. </summary>
        public void AddRequest(FqlRequest request)
        {
            this.FqlGroup.AddRequest(request);
        }

        /// <summary> Returns the result of the given <see cref="FqlRequest"/>. </summary>
        public IList<object> GetResult(FqlRequest request)
        {
            // Time requests come back converted to UTC, as FqlGroup does it.
            return this.FqlGroup.GetResult(request);
        }

        /// <summary> Attempts to get the result of the given <see cref="FqlRequest"/>. </summary>
        public bool TryGetResult(FqlRequest request, out IList<object> results)
        {
            return this.FqlGroup.TryGetResult(request, out results);
        }

        /// <summary> Adds the given <see cref="IntradayRequest"/> to the <see cref="IntradayGroup"/>. </summary>
        public void AddRequest(IntradayRequest request)
        {
            this.IntradayGroup.AddRequest(request);
        }

        /// <summary> Returns the result of the given <see cref="IntradayRequest"/>. </summary>
        public IntradayResponse GetResult(IntradayRequest request)
        {
            // Throws an assertion unless the intraday group is marked fetched.
            return this.IntradayGroup.GetResult(request);
        }

        /// <summary> Attempts to get the result of the given <see cref="IntradayRequest"/>. </summary>
        public bool TryGetResult(IntradayRequest request, out IntradayResponse response)
        {
            return this.IntradayGroup.TryGetResult(request, out response);
        }
    }
}
