using System.Collections.Generic;

namespace BelreVo.Platform.Application.ICS.Service
{
    /// <summary>
    /// Interface for Service Requests that have at least one Workstation file name.
    /// </summary>
    public interface IWorkstationFileServiceRequest
    {
        /// <summary>
        /// Get all Workstation file names for this request.
        /// </summary>
        IEnumerable<string> WorkstationFileNames { get; }
    }
}
