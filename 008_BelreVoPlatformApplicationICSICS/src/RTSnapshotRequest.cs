using BelreVo.Interop.EvdaRex;
using JetBrains.Annotations;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
    /// <summary>
    /// Immutable holder for one non-null RTRequest, fixed at construction and exposed read-only
    /// through Request.
    /// </summary>
    public class RTSnapshotRequest
    {
        [NotNull]
        private readonly RTRequest _request;

        [NotNull]
        public RTRequest Request => _request;

        public RTSnapshotRequest([NotNull] RTRequest request)
        {
            Contract.Requires(request != null);

            _request = request;
        }
    }
}
