using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Globalization;
using System.Linq;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Utilities;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.General.Drawings;
using BelreVo.Platform.Application.ICS.Model.Axis;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Interop.WelleDor;

namespace BelreVo.Platform.Application.ICS.Model
{
    //write this as a drawing series; we need a data object child, which drawing tools are allowed to have.
    public sealed class ReferenceLineSeries : DrawingSeries, IReferenceLineSeries
    {
        #region Public Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="ReferenceLineSeries"/> class.
        /// </summary>
        /// <param name="state">
        /// The state.
        /// </param>        
        public ReferenceLineSeries(ICS_State state, SinglePointTickerBasedDrawingData drawingData)
            : base(state,
                  drawingData,
                  DataGroupTransitionScaffolding.CreateEmptyDataGroupDoNotUse(),
                  String.Empty,
                  drawingData.Name,
                  null,
                  String.Empty,
                  DetectDrawStyle(drawingData))
        {
            InitSeries();
        }

        #endregion

        #region static helper members

        /// <summary>
        /// Detect the draw style based on the current tool type (vertical or horizontal reference line).
        /// </summary>
        private static IcsDrawStyle DetectDrawStyle(SinglePointTickerBasedDrawingData drawingData)
        {
            // Only vertical and horizontal reference lines may be built here; any other type goes
            // to the horizontal style below.
            Contract.Requires(drawingData.ToolType == DrawingTools.VerticalReferenceLine || drawingData.ToolType == DrawingTools.HorizontalReferenceLine);

            IcsDrawStyle detectedStyle;

            // Vertical lines are placed by date and use a line-only style; horizontal ones are
            // placed by value and use a numeric style.
            if (drawingData.ToolType == DrawingTools.VerticalReferenceLine)
            {
                detectedStyle = new IcsDrawStyle(LineDrawStyleCategory.Instance, DrawStyle.FC_DRAW_VERTICAL);
            }
            else
            {
                detectedStyle = new IcsDrawStyle(LineDrawStyleCategory.Instance, DrawStyle.FC_DRAW_HORIZONTAL);
            }

            return detectedStyle;
        }

        #endregion
        #region properties and methods

        public override string SingleToolName => "Reference Line";
        public override string PluralToolName => "Reference Lines";

        /// <summary>
        /// Entry point for reference lines to make their server state requests
        /// </summary>
        public override void RequestUpdate(bool updateChildren, BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.DataRequestGroup fqlRequests)
        {
            //nothing to do; has no data
        }

        /// <summary>
        /// Process the requests from the server for this series
        /// </summary>
        public override void ProcessUpdate(bool updateChildren, BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.DataRequestGroup fqlRequests)
        {
            //nothing to do; has no data
        }

        /// <summary>
        /// Reference lines are always ticker based tools.
        /// </summary>
        /// <returns>Always true.</returns>
        public override bool IsTickerBasedTool()
        {
            return true;
        }

        /// <summary>
        /// Returns the tool type; a reference line is not a series based tool.
        /// </summary>
        /// <returns></returns>
        public override SeriesDrawingToolType SeriesBasedToolType()
        {
            return SeriesDrawingToolType.NotSeries;
        }

        override protected string GenerateTooltipText()
        {
            SinglePointTickerBasedDrawingData drawingData = (SinglePointTickerBasedDrawingData)this.DrawingData;
            string result;

            if (drawingData.ToolType == DrawingTools.VerticalReferenceLine)
            {
                var date = drawingData.UtcDateTime;

                // The date is shown by day only, so intraday times on the same day give the same
                // tooltip.
                string formattedDateValue = date.ToString("dd-MMM-yyyy");

                result = $"Reference Line\nDate: {formattedDateValue}\n";
            }
            else if (drawingData.ToolType == DrawingTools.HorizontalReferenceLine)
            {
                // Small values keep four decimals so they do not round away: 0.12345 shows as
                // .1235, 12.345 as 12.35, and 0.5 as .5000.
                string formattedValue = Math.Abs(drawingData.Value) < 1.0 ? $"{drawingData.Value:.0000}" : $"{drawingData.Value:.00}";

                result = $"Reference Line\nValue: {formattedValue}\n";
            }
            else
            {
                // Any other tool type means the drawing data has gone wrong, so this throws rather
                // than showing an empty tooltip.
                throw new InvalidOperationException("Reference line series in inconsistent state - tool type must be a reference line");
            }

            return result;
        }

        /// <summary>
        /// Setup after a reference line is added: sets the series attributes and its data object child.
        /// </summary>
        private void InitSeries()
        {
            // Colour index 0 gives every reference line the same automatic colour.
            SetSeriesAutoColorIndex(0);

            SinglePointTickerBasedDrawingData drawingData = (SinglePointTickerBasedDrawingData)this.DrawingData;

            bool isVerticalReferenceLine = drawingData.ToolType == DrawingTools.VerticalReferenceLine;
            //VERT REF LINE = 16; HORIZ REF LINE = 17
            string drawStyleAttribute = $"DrawStyle={(isVerticalReferenceLine ? 16 : 17)}";
            //A reference line is a normal series with the following attributes unlike others series do. We need to add children here because
            //children are cleared in SetAttrsInInfo after the series in created in ICS_Chart.AddDataSeries, which happens after SetDAttrs causes a child to be added
            //InLegend=False (not quite sure if this does anything) || DrawStyle=16 (reference line bar) || AdjustAxes=False to be able to control axis min and max without Y axis judgement
            //SysPickable=False || InteractivityMode=-1
            var attrs = new List<string> { "InLegend=False", drawStyleAttribute, "AdjustAxes=False", "SysPickable=False", "InteractivityMode=-1", "ReferenceLineIsInteractable=True" };

            //Quick label attributes, only for horizontal reference lines
            if (DrawingData.ToolType == DrawingTools.HorizontalReferenceLine)
            {
                var seriesQuickLabelAttributes = new Dictionary<string, string>()
                {
                    { SeriesQuickLabelsEnumExtensionMethods.GetFdsAttribute(SeriesQuickLabelAttribute.Text), "<FDSLastY>" },
                    { SeriesQuickLabelsEnumExtensionMethods.GetFdsAttribute(SeriesQuickLabelAttribute.RightPositionModifier), "3" },
                    { SeriesQuickLabelsEnumExtensionMethods.GetFdsAttribute(SeriesQuickLabelAttribute.LeftPositionModifier), "3" },
                    { SeriesQuickLabelsEnumExtensionMethods.GetFdsAttribute(SeriesQuickLabelAttribute.FollowsSeriesColor), FdsChartConstants.True },
                    { SeriesQuickLabelsEnumExtensionMethods.GetFdsAttribute(SeriesQuickLabelAttribute.TextBoxDisplayStyle), "6" },
                    { SeriesQuickLabelsEnumExtensionMethods.GetFdsAttribute(SeriesQuickLabelAttribute.TextBoxFGStyle), "5" },
                    { SeriesQuickLabelsEnumExtensionMethods.GetFdsAttribute(SeriesQuickLabelAttribute.UsesTextBox), FdsChartConstants.False },
                    { SeriesQuickLabelsEnumExtensionMethods.GetFdsAttribute(SeriesQuickLabelAttribute.TextBoxBGColorFollowsSeries), FdsChartConstants.True },
                    { SeriesQuickLabelsEnumExtensionMethods.GetFdsAttribute(SeriesQuickLabelAttribute.MaximumColorContrast), FdsChartConstants.True },
                    { SeriesQuickLabelsEnumExtensionMethods.GetFdsAttribute(SeriesQuickLabelAttribute.Position), "2" }
            };
                attrs.AddRange(FdsChartUtilities.GenerateAttributeList(seriesQuickLabelAttributes));
            }
            // The attributes have to be applied before UpdateTooltip so the tooltip is built
            // against the final draw style.
            ObjectAttributes.SetUserAttributes(attrs);

            UpdateTooltip();

            // The list is emptied and applied again after the tooltip update; the call order
            // between these steps must be kept.
            attrs.Clear();
            ObjectAttributes.SetUserAttributes(attrs);

            //this is done in the original ICS too
            var seriesLibrary = _state.ServiceProvider.GetServiceOrThrow<Services.ISeriesLibrary>();

            var dataSeries = _state.GetSeriesCollection().getDateSeries();
            var dataDescriptorAttributes = new Dictionary<string, string>
            {
                {FdsChartDefaultFrequencyAttribute.Key, FdsChartDefaultFrequencyAttribute.Value}
            };
            // A date/value series with empty FQL tickers and the Abstract type is made so the
            // single point is supplied locally and never fetched.
            var seriesBehavior = seriesLibrary.CreateDateValueSeries(
                    id: dataSeries.getSeriesId(),
                    "Value",
                    formula: string.Empty,
                    rtField: string.Empty,
                    needsTicker: false,
                    supportsFiscalFrequencies: false,
                    type: DataType.None,
                    xType: drawingData.GetDateDataType(),
                    xAttrs: dataDescriptorAttributes,
                    yAttrs: dataDescriptorAttributes);


            var dataObject = ICS_Factories.CreateDataObject(
                    _state,
                    seriesBehavior.PrimaryDataSourceReference.DataSource,
                    Name,
                    XAxis,
                    false);

            // The data object holds exactly one point: the line's date and value.
            dataObject.ReplaceAllDataPoints(
                new List<DataPoint>
                {
                    new DataPoint(drawingData.UtcDateTime, drawingData.Value)
                });

            // The children are set last because the chart clears children when the series is
            // added; this puts the data object back in slot 2.
            SetChildForDrawingToolsOnlyBecauseThisIsATerribleHack(2, dataObject);
        }


        protected override void ApplyConfigurationOptionsDataToFdsChart()
        {
            SinglePointTickerBasedDrawingData drawingData = (SinglePointTickerBasedDrawingData)this.DrawingData;
            // The as-style check only guards a null DrawingData; a DrawingData of another type
            // throws at the cast.
            if (drawingData == null)
            {
                return;
            }

            ICS_Data singlePointTickerBasedDataObject = GetDefaultPrimaryDataSource();
            // One point replaces all others, so repeated calls never add up points.
            var dataPoints = new List<DataPoint>() { new DataPoint(
                ResultData.Create(drawingData.UtcDateTime, false, false),
                ResultData.Create(drawingData.Value, false, false)) };
            singlePointTickerBasedDataObject.ReplaceAllDataPoints(dataPoints);
        }

        /// <summary>
        /// Handle the drop by updating the drawing data and the data object child. The value can be NA!
        /// </summary>
        /// <param name="args">The drop event args carrying the dropped value.</param>
        public bool HandleDrop(ReferenceLineDropEventArgs args)
        {
            SinglePointTickerBasedDrawingData drawingData = (SinglePointTickerBasedDrawingData)this.DrawingData;
            if (drawingData == null)
            {
                return false;
            }

            // A NA drop is allowed: a vertical line stores NA as its date and a horizontal line
            // turns NA into a double.
            bool isNA = args.Value == NA.Val;

            switch (drawingData.ToolType)
            {
                case DrawingTools.HorizontalReferenceLine:
                    {
                        // The value is read with the invariant culture so the decimal separator
                        // does not depend on the user's locale.
                        var value = NaConvert.Convert<double>(args.Value, CultureInfo.InvariantCulture);
                        drawingData.Value = value;
                    }
                    break;
                case DrawingTools.VerticalReferenceLine:
                    if (isNA)
                    {
                        drawingData.UtcDateTime = (DateTime)NA.Val;
                    }
                    else
                    {
                        //denormalize local time to UTC
                        var timeZoneToConvertTo = TimeZoneInfo.Utc;
                        // Intraday charts show times in the host time zone, so the dropped time is
                        // converted from that zone; other frequencies use UTC.
                        if (_state.GetIcsChart().Frequency.Type == FrequencyType.Intraday)
                        {
                            timeZoneToConvertTo = _state.ServiceProvider.GetServiceOrThrow<Services.IHostSettingsService>().TimeZone;
                        }

                        var args3 = new List<object>();
                        args3.Add(args.Value);
                        // The rounding flag comes from the date data type, so the dropped date
                        // snaps the same way as the stored point.
                        var roundingFlag = ((SinglePointTickerBasedDrawingData)this.DrawingData).GetDateDataType().GetAttribute<FdsChartAddFlagAttribute>().Flag;
                        var normalizedArgs3List = FdsChartUtilities.DenormalizeDateTimeValues(args3, roundingFlag, timeZoneToConvertTo).ToList();
                        // Exactly one value goes in, so anything other than one value out is
                        // treated as a failure.
                        if (normalizedArgs3List.Count != 1)
                        {
                            throw new InvalidOperationException("Unable to denormalize DateTime values.");
                        }

                        DateTime normalizedArgs3 = NaConvert.Convert<DateTime>(normalizedArgs3List[0]);

                        drawingData.UtcDateTime = normalizedArgs3;
                    }
                    break;
                default:
                    // Other tool types return false and leave the drawing data, tooltip and chart
                    // as they were.
                    return false;
            }

            // The tooltip is refreshed before the data point is pushed, and both happen only after
            // a successful change.
            UpdateTooltip(refreshChart: true);
            ApplyConfigurationOptionsDataToFdsChart();

            return true;
        }

        #endregion
    }
}
