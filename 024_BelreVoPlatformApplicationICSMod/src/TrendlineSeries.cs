/*
 * Draws a two-point trendline on a chart and builds its tooltip. The tooltip shows both dates and
 * values, an annualized growth rate when the span is at least one day, and the total growth rate.
 * The line's extended state lives in TrendlineData.IsStretched and is mirrored into IsExtended at
 * construction and on each toggle. A toggle also raises a menu-changed event. A trendline is valid
 * unless both of its points coincide.
 */
namespace BelreVo.Platform.Application.ICS.Model
{
    using System;
    using System.Collections.Generic;
    using System.Globalization;
    using System.Text;
    using BelreVo.Interop;
    using BelreVo.Platform.Application.ICS.General;
    using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
    using BelreVo.Interop.WelleDor;

    public class TrendlineSeries : TwoPointDrawingSeries, IValidatable
    {
        /// <summary>
        /// These labels prefix the growth lines that GenerateTooltipText adds.
        /// </summary>
        public const string AnnualizedGrowthRateLabel = "Annualized Growth Rate";
        public const string GrowthRateLabel = "Growth Rate";

        private static readonly IcsDrawStyle InternalDrawStyle = new IcsDrawStyle(LineDrawStyleCategory.Instance,
            BelreVo.Interop.WelleDor.DrawStyle.FC_DRAW_TRENDLINE);

        /// <summary>
        /// A single set instance, returned on every call to CustomAttributeBlacklist.
        /// </summary>
        private readonly HashSet<string> _customAttributeBlackList = new HashSet<string> { "ExtendLine" };

        /// <summary>
        /// Copies the stored extended state into IsExtended before InitDrawingSeries runs.
        /// </summary>
        public TrendlineSeries(ICS_State state, TrendlineData data) : base(state, data, InternalDrawStyle)
        {
            IsExtended = data.IsStretched;
            InitDrawingSeries();
        }

        /// <summary>
        /// Starts from the base menu and also enables parallel copy.
        /// </summary>
        internal override SeriesMenuInfo GetMenuInfo()
        {
            SeriesMenuInfo info = base.GetMenuInfo();
            info.SupportsParallelCopy = true;
            return info;
        }

        public override string SingleToolName
        {
            get
            {
                const string result = "Trendline";
                return result;
            }
        }
        public override string PluralToolName
        {
            get
            {
                const string result = "Trendlines";
                return result;
            }
        }

        public override void RequestUpdate(bool updateChildren, DataRequestGroup fqlRequests)
        {
        }

        public override void ProcessUpdate(bool updateChildren, DataRequestGroup fqlRequests)
        {
        }

        /// <summary>
        /// Returns false only when both the dates and the values are equal, which is a zero-length
        /// line. Differing dates with equal values is still valid, as a flat line.
        /// </summary>
        public override bool IsValid()
        {
            TwoPointTickerBasedDrawingData data = (TwoPointTickerBasedDrawingData)DrawingData;
            return data.UtcFirstDateTime != data.UtcSecondDateTime
                   || (data.FirstValue != data.SecondValue);
        }

        /// <summary>
        /// The dates use the dd-MMM-yyyy format, and values and rates use the current culture.
        /// </summary>
        protected override string GenerateTooltipText()
        {
            TrendlineData trendlineData = (TrendlineData)DrawingData;
            StringBuilder sbToolTip = new StringBuilder("Trendline\n");

            string startDate = trendlineData.UtcFirstDateTime.ToString("dd-MMM-yyyy");
            string endDate = trendlineData.UtcSecondDateTime.ToString("dd-MMM-yyyy");
            sbToolTip.Append("Start Date: ").Append(startDate).Append("\n");
            sbToolTip.Append("End Date: ").Append(endDate).Append("\n");
            sbToolTip.Append("Start Value: ")
                .Append(trendlineData.FirstValue.ToString(CultureInfo.CurrentCulture).FormatDecimals(2))
                .Append("\n");
            sbToolTip.Append("End Value: ")
                .Append(trendlineData.SecondValue.ToString(CultureInfo.CurrentCulture).FormatDecimals(2)).Append("\n");

            double timespan;
            double totalGrowth;
            // A zero start value or zero-day span would divide by zero, so both rates are set to
            // 0.
            if (trendlineData.FirstValue == 0 || (trendlineData.UtcSecondDateTime - trendlineData.UtcFirstDateTime).TotalDays == 0)
            {
                timespan = 0;
                totalGrowth = 0;
            }
            else
            {
                TimeSpan ts = trendlineData.UtcSecondDateTime - trendlineData.UtcFirstDateTime;
                double trendLineRatio = trendlineData.SecondValue / trendlineData.FirstValue;
                // Worked example: start 100, end 121, span 730 days. The ratio is 1.21 and the
                // exponent is 365/730 = 0.5. That gives (1.1 - 1) * 100 = 10% annualized and 21%
                // total growth.
                timespan = (Math.Pow(trendLineRatio, 365 / ts.TotalDays) - 1) * 100;
                totalGrowth = (trendLineRatio - 1) * 100;
            }

            // Hidden for spans under one day, including negative spans where the second date is
            // earlier.
            if ((trendlineData.UtcSecondDateTime - trendlineData.UtcFirstDateTime) >= TimeSpan.FromDays(1))
            {
                sbToolTip.Append($"{AnnualizedGrowthRateLabel}: {timespan.ToString(CultureInfo.CurrentCulture).FormatDecimals(2)}%\n");
            }

            // Always shown, even when both rates were forced to 0 above.
            sbToolTip.Append($"{GrowthRateLabel}: {totalGrowth.ToString(CultureInfo.CurrentCulture).FormatDecimals(2)}%\n");

            return sbToolTip.ToString();
        }

        protected override bool IsInteractable()
        {
            return true;
        }

        protected override IcsDrawStyle ActiveDrawStyle => InternalDrawStyle;

        protected override void SetExtraAttributes(IList<string> attrs)
        {
            // Adds this attribute to the list the base class builds.
            attrs.Add("InteractionHandleRasterMode=6");
        }


        protected override bool SupportsDataExtended()
        {
            return true;
        }

        protected override HashSet<string> CustomAttributeBlacklist()
        {
            return _customAttributeBlackList;
        }
        /// <summary>
        /// Flips the stored flag and syncs IsExtended to it. It then raises SeriesMenuChangedArgs
        /// with fresh menu info so the chart's menu shows the new state.
        /// </summary>
        protected override void ToggleDataExtended()
        {
            TrendlineData data = (TrendlineData) DrawingData;
            data.IsStretched = !data.IsStretched;
            IsExtended = data.IsStretched;
            _state.GetIcsChart().RaiseChartEvent(new SeriesMenuChangedArgs(Name, this.GetMenuInfo()));
        }
    }
}
