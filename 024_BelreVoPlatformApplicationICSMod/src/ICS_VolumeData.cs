/*
 * Builds a volume data source and computes an upper outlier limit from its scaled points. If its
 * own definition lacks a valid FQL part or a valid real-time part, it builds a merged definition
 * using the chart's volume series primary source and creates its manager from that.
 */
using System;
using System.Linq;
using BelreVo.Platform.Application.ICS.Model.Axis;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model
{
    public class ICS_VolumeData : ICS_Data
    {
        public ICS_VolumeData(ICS_State state, DataSourceDescriptor descriptor, FdsChartDataNameInfo fdsChartObjectNames, FqlDataItemDefinitions originalFql, IXAxis xAxis)
            : base(state, descriptor, fdsChartObjectNames, originalFql, true, xAxis)
        {
            var desIdDef = (DataItemDefinition)descriptor.Definition;
            System.Diagnostics.Debug.Assert(desIdDef != null);
            // A merged definition is built only when one of the two parts is invalid. A fully
            // valid definition keeps whatever manager the base constructor set up. Each invalid
            // part is taken from the volume series' primary data source, while the intraday part
            // always stays this descriptor's own.
            if (!(desIdDef.IsFqlValid && desIdDef.IsRealTimeValid))
            {
                DataItemDefinition parentDataItemDef =
                    this._state.GetSeriesCollection().getVolumeSeries().Behavior.PrimaryDataSourceReference.DataSource.Definition
                        as
                        DataItemDefinition;

                FqlDataItemDefinitions newFql = desIdDef.IsFqlValid ? desIdDef.FqlDataItem : parentDataItemDef.FqlDataItem;
                RealTimeDataItemDefinitions newRt = desIdDef.IsRealTimeValid ? desIdDef.RealTimeDataItem : parentDataItemDef.RealTimeDataItem;
                IntradayDataItemDefinitions newIntraday = desIdDef.IntradayDataItem; //just take our idd


                IDataSourceManagerFactory dataSourceManagerFactory = this._state.GetDataSourceManagerFactory();
                DataItemDefinition newIddDefinition = new DataItemDefinition(descriptor.Definition.DataItemId, newFql, newRt, newIntraday, descriptor.Definition.Types, true);
                DataSourceManager = dataSourceManagerFactory.CreateDataSourceManager(this, newIddDefinition);
            }
        }

        /// <returns> outlier limit</returns>
        public double GetOutlierLimit()
        {
            double result = 0.0;

            var dataFiltered =
                GetScaledDataPoints()
                    .Select(o => NaConvert.Convert<double>(o.Y.Value))
                    .Where(o => o != NA.Val)
                    .ToList();

            //If there is no valid data points
            if (dataFiltered.Count == 0)
            {
                return NA.Val;
            }

            //Calculate Mean
            var average = dataFiltered.Average();

            //Calculate Standard deviation
            var standardDeviation = 0.0;
            // This is the sample standard deviation, with an n-1 divisor. For example, values 2, 4
            // and 6 give mean 4 and squared deviations 4+0+4=8. Then 8/2=4, the deviation is 2,
            // and the limit is 4 + 2*2 = 8.
            standardDeviation =
                Math.Sqrt(dataFiltered.Sum(d => Math.Pow(d - average, 2)) / (dataFiltered.Count() - 1));

            result = (average + 2 * standardDeviation);
            return result;

        }
    }
}
