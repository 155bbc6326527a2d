using BelreVo.Platform.Application.ICS.Application.BatchJobApplication;
using BelreVo.Platform.Application.ICS.Exporting;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Printing;

namespace BelreVo.Platform.Application.ICS.Application.Services
{
    /// <summary>
    /// The members of BatchingServices that its callers use through the service; BatchingServices implements it.
    /// </summary>
    public interface IBatchingServices
    {
        AsyncBatchJobInfo PrintJobAsync(PrintJobInfo jobInfo, ChartDocument currentChart);
        AsyncBatchJobInfo ExportJobAsync(ExportJobInfo jobInfo, ChartDocument currentChart);
        void Cancel();
        void Dispose();
    }
}
