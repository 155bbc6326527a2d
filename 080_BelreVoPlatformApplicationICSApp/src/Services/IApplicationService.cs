using BelreVo.Platform.Application.ICS.Model;

namespace BelreVo.Platform.Application.ICS.Application.Services
{
    /// <summary>
    /// The members of ApplicationService that its callers use through the service; ApplicationService implements it.
    /// </summary>
    public interface IApplicationService
    {
        void MonitorBatchJobAsync(int jobId);
        void SaveApplicationStateAsync();
        ControllerStateWrapper GetApplicationState();
    }
}
