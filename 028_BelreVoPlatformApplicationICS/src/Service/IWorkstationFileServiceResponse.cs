using System.Collections.Generic;

namespace BelreVo.Platform.Application.ICS.Service
{
    /// <summary>
    /// Interface for Service Responses that have Workstation file names.
    /// </summary>
    public interface IWorkstationFileServiceResponse
    {
        /// <summary>
        /// Apply the changes the correspond to the specified Workstation file names if mapped.
        /// Note that keys that correspond to names are actually not Workstation file names themselves; rather, they are local Workstation file name requests.
        /// </summary>
        /// <param name="responses">The local-understood representation of desired Workstation file names.<br />
        /// Keys are ICS file names within a Chart - that pertains to non-Workstation file names.<br />
        /// Values are local system "Workstation" fully qualified absolute file name paths.</param>
        /// <returns>True if the Workstation file name changes were applied at least to the service request, false otherwise.</returns>
        bool ApplyWorkstationFileResponse(IDictionary<string, string> responses);
    }
}
