/*
 * Read-only view of the host Office application and its kind, version and build, filled once by
 * InitializeOfficeApplicationGlobals.
 */
using BelreVo.OiRemote.HostContext.Enums;

namespace BelreVo.OiRemote.Common.Interfaces
{
    public interface IOfficeApplicationGlobals
    {
        object OfficeApp { get; }

        string OfficeVersion { get; }

        string OfficeBuild { get; }

        HostContextAppType? HostContextAppType { get; }

        void InitializeOfficeApplicationGlobals(object officeApplication);
    }
}
