/*
 * Runs a TimeSalesGroup asynchronously and accepts an off-hours flag.
 */
using System.Threading.Tasks;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher {
    public interface ITimeSalesFetcher {
        void SetIsOffHour(bool isOffHour);
        Task ExecuteAsync(TimeSalesGroup tsRequests);
    }
}
