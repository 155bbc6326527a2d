/*
 * Declares a two-step update over an FqlGroup: a request that also carries DataSourceParameter,
 * then the processing of a group.
 */
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;
using BelreVo.Platform.Application.ICS.Model.Services;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource
{
    public interface IRequestable
    {
        void RequestUpdate(FqlGroup fqlRequests, DataSourceParameter pars);
        void ProcessUpdate(FqlGroup fqlRequests);
    }
}
