/*
 * Single synchronous call mapping a TimeSalesServiceRequest to a TimeSalesServiceResponse.
 */
using BelreVo.Interop.BelreVo_API;
using Newtonsoft.Json;
using log4net;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher {
    public interface ITimeSalesServerWrapper {
        TimeSalesServiceResponse GetTimeSalesResponse(TimeSalesServiceRequest request);
    }
}
