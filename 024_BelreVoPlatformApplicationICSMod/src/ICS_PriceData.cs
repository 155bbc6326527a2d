using System;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.Axis;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Model
{
    public class ICS_PriceData : ICS_Data
    {
        public ICS_PriceData(ICS_State state, DataSourceDescriptor descriptor, FdsChartDataNameInfo fdsChartObjectNames, FqlDataItemDefinitions originalFql, IXAxis xAxis)
            : base(state, descriptor, fdsChartObjectNames, originalFql, true, xAxis, String.Empty) //i cant find an example where the definition is real time
        {
            // This cast throws InvalidCastException if the descriptor's definition is of another
            // type.
            var descriptorDefinition = (DataItemDefinition)descriptor.Definition;

            /* If your series definition doesn't specify FQL you will need to get it from somewhere.   in this case, we will use the fql from the primary data source. */
            if (!descriptorDefinition.IsFqlValid || !descriptorDefinition.IsRealTimeValid)
            {
                //we need to find an fql from somewhere - get it from the primary series.
                var seriesDns = _state.GetSeriesCollection().getPriceSeries().Behavior.PrimaryDataSourceReference.DataSource.Definition as DataItemDefinition;
                
                if (seriesDns == null)
                    throw new InvalidOperationException("Price definition is null");

                //we rely on this to get the fql if we cannot get it from the definition. 
                var sdnsFql = descriptorDefinition.IsFqlValid ? descriptorDefinition.FqlDataItem : seriesDns.FqlDataItem;
                
                var sdnsRealTime = descriptorDefinition.IsRealTimeValid ? descriptorDefinition.RealTimeDataItem : seriesDns.RealTimeDataItem;
               
             
                // Intraday is always taken from the descriptor, never from the primary series.
                var descriptorIntraday = descriptorDefinition.IntradayDataItem;

                var factoryForDataSourceManager = _state.GetDataSourceManagerFactory();
                var definition = new DataItemDefinition(descriptor.Definition.DataItemId, sdnsFql, sdnsRealTime, descriptorIntraday, descriptor.Definition.Types, true);

                DataSourceManager = factoryForDataSourceManager.CreateDataSourceManager(this, definition);
            }
        }
    }
}
