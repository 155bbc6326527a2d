using System;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Axis;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.ReportView
{
    /// <summary>
    /// Helpers used to build the report view tables from the chart.
    /// </summary>
    public static class TableHelpers
    {
        /// <summary>
        /// Create the Proper Prep Function to allow us to avoid Null errors all together.
        /// </summary>
        /// <param name="xValue"></param>
        /// <param name="fqlReturnType"></param>
        /// <returns></returns>
        public static Func<System.IComparable, System.IComparable> GetXPrepFunction(IComparable xValue, DataType fqlReturnType)
        {
            // if called XYZ with numerical let formatter do the formatting
            if (xValue is DateTime || fqlReturnType == DataType.DateTime || fqlReturnType == DataType.Date)
            {
                // A DateTime value, or a declared Date or DateTime type, takes the DateTime
                // conversion; everything else becomes a string.
                return (val) => NaConvert.Convert<DateTime>(val);
            }
            return (val) => NaConvert.Convert<string>(val);
        }

        /// <summary>
        /// Check to see if the chart has any intraday data on it.
        /// </summary>
        /// <param name="chart"></param>
        /// <returns></returns>
        public static bool HasIntradayData(ICS_Chart chart)
        {
            if (null == chart) throw new ArgumentNullException("chart");

            // An intraday chart frequency is enough on its own; otherwise any single intraday
            // series makes the result true.
            var hasIntradayFrequency = true;
            if (chart.Frequency.Type != FrequencyType.Intraday)//if we have a DAILY chart, we MUST display intraday data if it is requested
            {
                hasIntradayFrequency = chart.SeriesObjects.Any(ser => ser.GetFullyResolvedFrequency().Type == FrequencyType.Intraday);
            }

            return hasIntradayFrequency;
        }

        /// <summary>
        ///     Returns true if any of the plots xaxis is of type tenor
        ///     This is being used to determin if we are in rebaled mode or not.
        /// </summary>
        /// <param name="chart"></param>
        /// <returns></returns>
        public static bool HasTenorAxis(ICS_Chart chart)
        {
            // Throws if a series has no X axis; true as soon as one series uses an absolute tenor
            // axis.
            return chart.SeriesObjects.Any(ser => ser.XAxis.AxisType == XAxisType.Tenor);
        }

        /// <summary>
        ///     This method will check all of the following conditions to tell us if the data is 
        ///     useful for us in the report view
        ///     @condition -1 : data is valid DataObject.
        ///     @condition -2 : data is a valid Series with the right indexes active.
        ///     @condition -3 : DataForDataView of its parentSeries contains this ICS_Data - it is important that
        ///     We limit the usage of this type of code to when it is required and not bleed the message by promoting it
        ///     to things like PrimaryData.
        /// </summary>
        /// <param name="data">the data to be tested</param>
        /// <returns>true if its valid</returns>
        public static bool IsDataValidForDataGrid(this ICS_Data data)
        {
            // A null input is never valid, so callers can pass FirstOrDefault results straight in.
            if (null == data)
            {
                return false;
            }

            var icsSeries = data.GetSeriesParent();

            var hasSeriesParent = data.Parent != null;
            var isForcedOutOfDataGrid = false;
            var hasAChartParent = data.GetPlotParent() != null;
            var showableSeries = false;
            // Starts true so the list check cannot fail data without a series; such data still
            // fails because showableSeries stays false.
            var containedInItsParentsDataForDataViewList = true;
            if (null != icsSeries)
            {
                containedInItsParentsDataForDataViewList = icsSeries.DataForDataView.Contains(data);
                // Despite the name, this is true when the parent series has active primary data,
                // and the result requires it to be true.
                isForcedOutOfDataGrid = icsSeries.ActiveIcsData.Any(d => d.IsPrimaryData());

                showableSeries = icsSeries.CanSeriesBeVisible();
            }
            // Data with no points is left out, so a bucket never starts empty when it was built
            // from index 0.
            var hasData = data.GetUnscaledDataPoints().Any();
            return hasSeriesParent && isForcedOutOfDataGrid && containedInItsParentsDataForDataViewList && showableSeries && hasAChartParent && hasData;
        }
    }
}
