using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Interop.WelleDorUnicode;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Drawings;
using BelreVo.Platform.Application.ICS.Model.Drawings;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// Use this class for creating DrawingTools. 
    /// All operations will normalize the DateTime to UTC.
    /// </summary>
    public class DrawingToolFactory
    {
        /// <summary>
        /// Creates an empty drawing tool.
        /// </summary>
        /// <param name="tool">The drawing tool.</param>
        /// <returns></returns>
        public static BaseDrawingData CreateEmptyDrawingTool(DrawingTools tool)
        {
            // The tool's data type must have a public parameterless constructor, or CreateInstance
            // throws.
            return (BaseDrawingData)System.Activator.CreateInstance(DrawingToolsHelpers.GetDrawingDataType(tool));
        }

        /// <summary>
        /// Creates a drawing tool from the chart information.
        /// </summary>
        /// <param name="tool">The tool.</param>
        /// <param name="plotName">Name of the plot.</param>
        /// <param name="seriesName">Name of the series.</param>
        /// <param name="data">The data.</param>
        /// <param name="mode">The mode.</param>
        /// <param name="axisNum">The axis num.</param>
        /// <param name="currentChartTimezone">The current chart timezone.</param>
        /// <param name="dateDataType">Data Type of the x-axis dates.</param>
        /// <returns></returns>
        /// <exception cref="System.FormatException">
        /// </exception>
        public static TwoPointTickerBasedDrawingData CreateTwoPointTickerDataFromChartData(DrawingTools tool, string plotName, string seriesName, string data, int mode, string axisNum, TimeZoneInfo currentChartTimezone, DataType dateDataType)
        {
            // Only tools whose data type derives from TwoPointTickerBasedDrawingData are allowed,
            // because the result is cast to that type.
            Contract.Requires(typeof(TwoPointTickerBasedDrawingData).IsAssignableFrom(tool.GetDrawingDataType()), "Drawing Tool must be a Two Point Ticker Based Tool");

            var newDrawing = (TwoPointTickerBasedDrawingData)System.Activator.CreateInstance(tool.GetDrawingDataType());

            newDrawing.Parent = plotName;
            newDrawing.Modes = ModeConvert(mode);
            newDrawing.PinnedSeries = seriesName;
            newDrawing.RawFdsChartAxis = axisNum;

            // The chart sends the points as space-separated values in the order "X1 Y1 X2 Y2", for
            // example "40120 101.5 40130 99.2". Any tokens after the fourth are ignored.
            string[] split = data.Split(' ');
            // Fewer than four tokens cannot describe two points, so this throws FormatException
            // instead of an index error inside ChartEventParseHelper.
            if (split.Count() < 4)
            {
                throw new FormatException(string.Format("Invalid data from chart event: {0}", data));
            }

            var chartEventPoints = new ChartEventParseHelper(split);
            var valuesToConvert = new List<object> { chartEventPoints.X1, chartEventPoints.X2 };
            // The date data type must carry an FdsChartAddFlagAttribute; the flag it gives tells
            // how the chart's x values encode dates.
            AddFlags fdsAddFlag = dateDataType.GetAttribute<FdsChartAddFlagAttribute>().Flag;
            var convertedDataList = FdsChartUtilities.DenormalizeDateTimeValues(valuesToConvert, fdsAddFlag, currentChartTimezone).ToList();

            // One date is expected per x value; any other count means the chart values could not
            // be mapped to dates.
            if (convertedDataList.Count != 2)
            {
                throw new InvalidOperationException("Unable to denormalize DateTime values.");
            }

            newDrawing.UtcFirstDateTime = NaConvert.Convert<DateTime>(convertedDataList[0]);
            newDrawing.FirstValue = chartEventPoints.Y1;

            newDrawing.UtcSecondDateTime = NaConvert.Convert<DateTime>(convertedDataList[1]);
            newDrawing.SecondValue = chartEventPoints.Y2;

            // Set before ValidateAndCorrect, so that step works with the final dates, values and
            // date type.
            newDrawing.SetDateDataType(dateDataType);
            // Runs last, after every field has been filled in from the chart event.
            newDrawing.ValidateAndCorrect();
            return newDrawing;
        }

        /// <summary>
        /// Converts the mode over to the ModesDrawingCanServiceFully enum.
        /// </summary>
        /// <param name="mode">The mode.</param>
        /// <returns></returns>
        private static DrawingChartModes ModeConvert(int mode)
        {
            // Maps the chart's numeric mode to DrawingChartModes: 0 Absolute, 1 Index, 2 Relative,
            // 4 YTM, 5 YTW. Any other value, including 3, gives AllModes.
            switch (mode)
            {
                case 1:
                    {
                        return DrawingChartModes.Index;
                    }

                case 2:
                    {
                        return DrawingChartModes.Relative;
                    }

                case 0:
                    {
                        return DrawingChartModes.Absolute;
                    }

                case 4:
                    {
                        return DrawingChartModes.YTM;
                    }

                case 5:
                    {
                        return DrawingChartModes.YTW;
                    }

                default:
                    {
                        return DrawingChartModes.AllModes;
                    }
            }
        }

        /// <summary>
        /// Creates a drawing for a singular point, this will always be a TickerBased drawing here.
        /// </summary>
        /// <param name="tool">The tool.</param>
        /// <param name="plotName">Name of the plot.</param>
        /// <param name="xCoord">X coord.</param>
        /// <param name="yCoord">Y coord.</param>
        /// <param name="axisNum">The axis num.</param>
        /// <param name="mode">The mode.</param>
        /// <param name="timezone">The timezone.</param>
        /// <param name="dateDataType">Data Type of the x-axis dates.</param>
        /// <returns></returns>
        public static SinglePointTickerBasedDrawingData CreateSinglePointTickerBasedDataFromChartData(DrawingTools tool, string plotName, double xCoord, double yCoord, string axisNum, int mode, TimeZoneInfo timezone, DataType dateDataType)
        {
            SinglePointTickerBasedDrawingData data;

            // A TextBox gets TextBoxData; every other tool uses the base single-point type, so the
            // result type depends only on this check.
            if (tool == DrawingTools.TextBox)
            {
                data = new TextBoxData();
            }
            else
            {
                data = new SinglePointTickerBasedDrawingData();
            }

            data.Modes = ModeConvert(mode);
            // Only the x coordinate is a date; the y coordinate is stored unchanged as Value.
            var valuesToConvert = new List<object> { xCoord };

            AddFlags fdsAddFlag = dateDataType.GetAttribute<FdsChartAddFlagAttribute>().Flag;
            var convertedDataList = FdsChartUtilities.DenormalizeDateTimeValues(valuesToConvert, fdsAddFlag, timezone).ToList();

            if (convertedDataList.Count != 1)
            {
                throw new InvalidOperationException("Unable to denormalize DateTime values.");
            }

            data.Parent = plotName;
            data.ToolType = tool;
            data.UtcDateTime = NaConvert.Convert<DateTime>(convertedDataList[0]);
            data.Value = yCoord;
            data.SetDateDataType(dateDataType);
            data.RawFdsChartAxis = axisNum;
            return data;
        }

        /// <summary>
        /// Creates the series data from the tool and chart data.
        /// </summary>
        /// <param name="tool">The tool.</param>
        /// <param name="plotName">Name of the plot.</param>
        /// <param name="seriesName">Name of the series.</param>
        /// <param name="dateDataType">Data Type of the x-axis dates.</param>
        /// <returns></returns>
        public static BaseDrawingData CreateSeriesDataFromToolAndChartData(DrawingTools tool, string plotName, string seriesName, DataType dateDataType)
        {            
            // Tools that are not listed in the switch get an empty BaseDrawingData, so unsupported
            // tools never return null.
            BaseDrawingData data = new BaseDrawingData();
            switch (tool)
            {
                case DrawingTools.Average:
                    data = CreateAverageDataFromChartData(plotName, seriesName);
                    break;
                case DrawingTools.StandardDeviation:
                    data = CreateStandardDeviationDataFromChartData(plotName, seriesName);
                    break;
                case DrawingTools.Median:
                    data = CreateMedianDataFromChartData(plotName, seriesName);
                    break;
                case DrawingTools.RegressionLine:
                    data = CreateRegressionDataFromChartData(plotName, seriesName);
                    break;
                case DrawingTools.QuadrantLines:
                    data = CreateQuadrantLinesDataFromChartData(plotName, seriesName, dateDataType);
                    break;
                case DrawingTools.TironeLevels:
                    data = CreateTironeLevelsDataFromChartData(plotName, seriesName, dateDataType);
                    break;
                case DrawingTools.SeriesTextBox:
                    data = CreateSeriesTextBoxDataFromChartData(plotName, seriesName, dateDataType);
                    break;
            }

            return data;
        }

        /// <summary>
        /// Creates the average data from chart data.
        /// </summary>
        /// <param name="plotName">Name of the plot.</param>
        /// <param name="seriesName">Name of the series.</param>
        /// <returns></returns>
        public static BaseDrawingData CreateAverageDataFromChartData(string plotName, string seriesName)
        {
            BaseDrawingData newData = CreateSeriesData(plotName, seriesName);
            newData.ToolType = DrawingTools.Average;
            return newData;
        }

        /// <summary>
        /// Creates the standard deviation data from chart data.
        /// </summary>
        /// <param name="plotName">Name of the plot.</param>
        /// <param name="seriesName">Name of the series.</param>
        /// <returns></returns>
        public static BaseDrawingData CreateStandardDeviationDataFromChartData(string plotName, string seriesName)
        {
            BaseDrawingData newData = CreateSeriesData(plotName, seriesName);
            newData.ToolType = DrawingTools.StandardDeviation;
            return newData;
        }

        /// <summary>
        /// Creates the median data from chart data.
        /// </summary>
        /// <param name="plotName">Name of the plot.</param>
        /// <param name="seriesName">Name of the series.</param>
        /// <returns></returns>
        public static BaseDrawingData CreateMedianDataFromChartData(string plotName, string seriesName)
        {
            BaseDrawingData newData = CreateSeriesData(plotName, seriesName);
            newData.ToolType = DrawingTools.Median;
            return newData;
        }

        /// <summary>
        /// Creates the regression data from chart data.
        /// </summary>
        /// <param name="plotName">Name of the plot.</param>
        /// <param name="seriesName">Name of the series.</param>
        /// <returns></returns>
        public static BaseDrawingData CreateRegressionDataFromChartData(string plotName, string seriesName)
        {
            BaseDrawingData newData = CreateSeriesData(plotName, seriesName);
            newData.ToolType = DrawingTools.RegressionLine;
            return newData;
        }

        /// <summary>
        /// Creates the quadrant lines data from chart data.
        /// </summary>
        /// <param name="plotName">Name of the plot.</param>
        /// <param name="seriesName">Name of the series.</param>
        /// <param name="dateDataType">Data Type of the x-axis dates.</param>
        /// <returns></returns>
        public static BaseDrawingData CreateQuadrantLinesDataFromChartData(string plotName, string seriesName, DataType dateDataType)
        {
            return CreateMovableSeriesData(plotName, seriesName, dateDataType, DrawingTools.QuadrantLines);
        }

        /// <summary>
        /// Creates the tirone levels data from chart data.
        /// </summary>
        /// <param name="plotName">Name of the plot.</param>
        /// <param name="seriesName">Name of the series.</param>
        /// <param name="dateDataType">Data Type of the x-axis dates.</param>
        /// <returns></returns>
        public static BaseDrawingData CreateTironeLevelsDataFromChartData(string plotName, string seriesName, DataType dateDataType)
        {
            return CreateMovableSeriesData(plotName, seriesName, dateDataType, DrawingTools.TironeLevels);
        }

        /// <summary>
        /// Creates the series text box data from chart data.
        /// </summary>
        /// <param name="plotName">Name of the plot.</param>
        /// <param name="seriesName">Name of the series.</param>
        /// <param name="dateDataType">Data Type of the x-axis dates.</param>
        /// <returns></returns>
        public static BaseDrawingData CreateSeriesTextBoxDataFromChartData(string plotName, string seriesName, DataType dateDataType)
        {
            // The new series text box starts with this help text as its content.
            return CreateSeriesTextBoxDrawingData(plotName, seriesName, "Double-click to edit text.\nRight-click to edit options.", dateDataType, DrawingTools.SeriesTextBox);
        }

        /// <summary>
        /// Creates the base series data.
        /// </summary>
        /// <param name="plotName">Name of the plot.</param>
        /// <param name="seriesName">Name of the series.</param>
        /// <returns></returns>
        private static BaseDrawingData CreateSeriesData(string plotName, string seriesName)
        {
            var newData = new SeriesDrawingData { Parent = plotName };
            // newData is already a SeriesDrawingData, so this cast never fails and the null check
            // always passes.
            var dataObj = newData as SeriesDrawingData;
            if (dataObj != null)
            {
                dataObj.Series = seriesName;
            }

            return newData;
        }

        /// <summary>
        /// Creates the movable series data.
        /// </summary>
        /// <param name="plotName">Name of the plot.</param>
        /// <param name="seriesName">Name of the series.</param>
        /// <param name="dateDataType">Data Type of the x-axis dates.</param>
        /// <param name="toolType">The tool type.</param>
        /// <returns></returns>
        private static BaseDrawingData CreateMovableSeriesData(string plotName, string seriesName, DataType dateDataType, DrawingTools toolType)
        {
            var newData = new MovableSeriesDrawingData { Parent = plotName, Series = seriesName, ToolType = toolType };
            newData.SetDateDataType(dateDataType);
            // Both points start as NA, meaning they are not placed yet. They get real dates when
            // SeriesMoved reads them back after the user drags them.
            newData.UtcFirstPointDateTime = (DateTime)NA.Val;
            newData.UtcLastPointDateTime = (DateTime)NA.Val;
            return newData;
        }

        /// <summary>
        /// Creates the series text box drawing data.
        /// </summary>
        /// <param name="plotName">Name of the plot.</param>
        /// <param name="seriesName">Name of the series.</param>
        /// <param name="text">The text.</param>
        /// <param name="dateDataType">Data Type of the x-axis dates.</param>
        /// <param name="toolType">The tool type.</param>
        /// <returns></returns>
        private static BaseDrawingData CreateSeriesTextBoxDrawingData(string plotName, string seriesName, string text, DataType dateDataType, DrawingTools toolType)
        {
            var newData = new SeriesTextBoxDrawingData { Parent = plotName, Series = seriesName, ToolType = toolType };
            newData.SetDateDataType(dateDataType);
            newData.Text = text;
            // -1 is the starting value of Point for a new series text box.
            newData.Point = -1;
            return newData;
        }

        /// <summary>
        ///  Helper class to help parse the line data from the toggle event.
        /// </summary>
        private class ChartEventParseHelper
        {
            public ChartEventParseHelper(string[] points)
            {
                // The input order is X1 Y1 X2 Y2, so the x values come from even indexes and the y
                // values from odd indexes.
                X1 = NaConvert.Convert<double>(points[0]);
                X2 = NaConvert.Convert<double>(points[2]);
                Y1 = NaConvert.Convert<double>(points[1]);
                Y2 = NaConvert.Convert<double>(points[3]);
            }

            public double X1 { get; private set; }

            public double X2 { get; private set; }

            public double Y1 { get; private set; }

            public double Y2 { get; private set; }
        }
    }
}
