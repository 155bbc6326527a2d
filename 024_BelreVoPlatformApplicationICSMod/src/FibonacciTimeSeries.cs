/*
 * Defines the Fibonacci time zones drawing as a two-point drawing series with a fixed line draw
 * style. The constructor calls InitDrawingSeries and then forces the series into the extended
 * state. The series adds no data requests, is valid only while its two values differ, and uses
 * constant tool names and tooltip. Its extra attributes set the label, the series and baseline
 * foreground styles, and the interaction handle, and they also include ExtendLine=True.
 */
using System.Collections.Generic;

using System.Collections;
using System.Diagnostics.Contracts;

using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Interop.WelleDor;
using FDPL = BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;

namespace BelreVo.Platform.Application.ICS.Model
{
    public class FibonacciTimeSeries : TwoPointDrawingSeries, IValidatable
    {
        /// <summary>
        /// One style instance shared by every FibonacciTimeSeries. Static initializers run before
        /// the first instance is built, so the value is already set when the constructor passes it
        /// to the base.
        /// </summary>
        private static readonly IcsDrawStyle InternalDrawStyle =
            new IcsDrawStyle(LineDrawStyleCategory.Instance, DrawStyle.FC_DRAW_FIBTIMEZONES);

        public override string SingleToolName
        {
            get
            {
                string retSTName = "Fibonacci Time Zones";

                Contract.Ensures(retSTName != null);
                return retSTName;
            }
        }

        public override string PluralToolName
        {
            get
            {
                string retPTName = "Fibonacci Time Zones";

                Contract.Ensures(retPTName != null);
                return retPTName;
            }
        }

        public FibonacciTimeSeries(ICS_State state, FibonacciTimeData data)
            : base(state, data, InternalDrawStyle)
        {
            InitDrawingSeries();
            // Assigned after InitDrawingSeries, so the series is extended regardless of the state
            // left by the base setup.
            IsExtended = true;
        }

        /// <summary>
        /// Adds nothing to fqlRequests, so no query is sent on this series' behalf.
        /// </summary>
        public override void RequestUpdate(
            bool updateChildren, DataRequestGroup fqlRequests)
        {
            // Does nothing

            return;
        }

        public override void ProcessUpdate(bool updateChildren, DataRequestGroup fqlRequests)
        {
            // Does nothing

            return;
        }

        protected override string GenerateTooltipText()
        {
            string tooltipText = "Fibonacci Time Zones";
            Contract.Ensures(tooltipText != null);
            return tooltipText;
        }

        public override bool IsValid()
        {
            // DrawingData must derive from TwoPointTickerBasedDrawingData, or this cast throws
            // InvalidCastException.
            TwoPointTickerBasedDrawingData fibData = (TwoPointTickerBasedDrawingData)DrawingData;
            // Equal values are invalid: 3 and 3 returns false, while 3 and 8 returns true.
            if (fibData.FirstValue == fibData.SecondValue)
            {
                return false;
            }

            return true;
        }

        protected override bool IsInteractable()
        {
            return true;
        }

        protected override IcsDrawStyle ActiveDrawStyle { get { return InternalDrawStyle; } }

        /// <summary>
        /// Unlike the retracement series, which blacklists ExtendLine, this list sets
        /// ExtendLine=True itself, on top of IsExtended being set in the constructor.
        /// </summary>
        protected override void SetExtraAttributes(IList<string> attrs)
        {
            attrs.Add("SeriesLabel1Format=#I");
            attrs.Add("SeriesLabel1FontHeight=12");
            attrs.Add("SeriesLabel1ColorFollowsSeriesColor=False");
            attrs.Add("SeriesFGStyle=1");
            attrs.Add("InteractionHandleRasterMode=5");
            attrs.Add("InteractionHandleFGWidth=5");
            attrs.Add("BaseLineFGStyle=1");
            attrs.Add("ExtendLine=True");
        }
    }
}
