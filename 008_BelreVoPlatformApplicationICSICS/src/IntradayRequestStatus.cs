/*
 * Two states for an intraday request: None or Cancelled.
 */
namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher {
    internal enum IntradayRequestStatus {
        None,
        Cancelled
    }
}
