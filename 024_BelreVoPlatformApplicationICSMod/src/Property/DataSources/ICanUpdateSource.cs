/*
 * Disposable contract for a value source: it adds requests to a data request group, processes that
 * group's update, can cancel its real-time subscription, and reports changes through ValueUpdated.
 */
using System;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource;

namespace BelreVo.Platform.Application.ICS.Model.Property.DataSources
{
    public interface ICanUpdateSource : IDisposable
    {
        void RequestUpdate(DataSourceParameter dsp, DataRequestGroup group);

        void ProcessUpdate(DataRequestGroup group);

        void CancelRealTimeSubscription();

        event EventHandler<ValueUpdatedEventArg> ValueUpdated;
    }
}
