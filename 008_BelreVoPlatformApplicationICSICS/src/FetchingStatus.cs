/*
 * Three fetch stages: BeforeFetch, Fetching, Fetched.
 */
namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher {
    internal enum FetchingStatus {
        BeforeFetch,
        Fetching,
        Fetched
    }
}
