using BelreVo.OiRemote.HostContext.Models;
using BelreVo.OiRemote.HostContext.Enums;

namespace BelreVo.OiRemote.HostContext.Interfaces
{
    /// <summary>
    /// Builds a host context from the UI type plus the host recorded in OfficeApplicationGlobals.
    /// Called before that is initialized, the app details can only be null.
    /// </summary>
    public interface IHostContextProvider
    {
        /// <summary>
        /// Creates a HostContext object from a given UI type. This uses <see cref="BelreVo.OiRemote.Common.Services.OfficeApplicationGlobals"/>
        /// to get the application from which the Oi Remote add-in was launched.
        /// </summary>
        /// <param name="hostContextUiType">The HostContextUiType <see cref="BelreVo.OiRemote.HostContext.Enums.HostContextUiType"/></param>
        /// <returns>A HostContext object containing the UI type from which the Oi Remote add-in
        /// was launched and the Office application and version.</returns>
        HostContext.Models.HostContext GetHostContext(HostContextUiType hostContextUiType);
    }
}
