using BelreVo.Interop.BelreVo_API;
using System.Collections.Generic;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.SnapshotService
{  
    // Interface that defines the FdsSnapshotService class.
    public interface IFdsSnapshotService
    {
        #region Methods

        /// <summary>
        /// To request snapshot data
        /// </summary>
        /// <param name="requests">List of <see cref="SnapshotServiceRequest"/> for Snapshot request</param>
        /// <returns>A dictionary of each requests and their result</returns>
        SnapshotServiceResponse RequestSnapshots(ISet<SnapshotServiceRequest> requests);

        #endregion
    }
}
