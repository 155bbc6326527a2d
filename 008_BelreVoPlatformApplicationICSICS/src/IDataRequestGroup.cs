/*
 * Write-only switch letting callers allow or forbid cache use.
 */
namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher {
    public interface IDataRequestGroup {
        bool CanUseCache { set; }
    }
}
