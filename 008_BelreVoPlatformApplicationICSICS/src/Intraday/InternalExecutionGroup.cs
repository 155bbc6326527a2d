/*
 * Bundles an IntradayGroup, TimeSalesGroup and SnapshotGroup for one execution; all three must be
 * non-null, and the readonly references are fixed at construction, though each group's own
 * contents can still change.
 */
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.RealTime;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.Intraday
{
    internal class InternalExecutionGroup
    {
        public readonly IntradayGroup IntradayGroup;
        public readonly TimeSalesGroup TimeSalesGroup;
        public readonly SnapshotGroup SnapshotGroup;

        public InternalExecutionGroup(IntradayGroup ig, TimeSalesGroup tsg, SnapshotGroup ssg)
        {
            Contract.Requires(ig != null);
            Contract.Requires(tsg != null);
            Contract.Requires(ssg != null);
            this.IntradayGroup = ig;
            this.TimeSalesGroup = tsg;
            this.SnapshotGroup = ssg;
        }
    }

}
