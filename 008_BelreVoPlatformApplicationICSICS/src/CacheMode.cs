/*
 * Two-state cache setting: ENABLED or DISABLED.
 */
namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher { 
    public enum CacheMode {
        ENABLED,
        DISABLED
    }
}
