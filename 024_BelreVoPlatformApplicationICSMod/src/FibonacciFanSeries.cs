/*
 * Defines the Fibonacci fan drawing as a two-point drawing series built on a fixed line draw
 * style. Its constructor calls InitDrawingSeries and then marks the series as extended. Like the
 * other two-point series here, it adds no data requests, it is valid only while its two values
 * differ, and it has constant tool names and tooltip. SetExtraAttributes configures two labels:
 * both use font height 12 and neither follows the series color. It also sets the interaction
 * handle values.
 */
using System.Collections;
using System.Collections.Generic;

using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using System.Diagnostics.Contracts;
using BelreVo.Interop.WelleDor;

using FDPL = BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;

namespace BelreVo.Platform.Application.ICS.Model
{
    public class FibonacciFanSeries : TwoPointDrawingSeries, IValidatable
    {
        #region Public Properties

        #region Overrides

        public override string SingleToolName
        {
            get
            {
                string retSTName = "Fibonacci Fan";

                Contract.Ensures(retSTName != null);
                return retSTName;
            }
        }

        public override string PluralToolName
        {
            get
            {
                string retPTName = "Fibonacci Fans";

                Contract.Ensures(retPTName != null);
                return retPTName;
            }
        }

        #endregion


        #endregion
        // End 'Public Properties' -----------------------------

        #region Constructors

        public FibonacciFanSeries(ICS_State state, FibonacciFanData data)
            : base(state, data, InternalDrawStyle)
        {
            InitDrawingSeries();
            // Set after InitDrawingSeries, so the fan ends up extended whatever the base setup
            // left in IsExtended.
            IsExtended = true;
        }

        #endregion
        // End 'Constructors' -----------------------------

        #region Public Methods and Properties

        private static readonly IcsDrawStyle InternalDrawStyle =
            new IcsDrawStyle(LineDrawStyleCategory.Instance, DrawStyle.FC_DRAW_FIBFAN);

        /// <summary>
        /// Leaves fqlRequests untouched, so the fan never adds a query to the request group, and
        /// ProcessUpdate has nothing to apply.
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

        #endregion
        // End 'Public Methods' -----------------------------

        #region Methods

        protected override string GenerateTooltipText()
        {
            string tooltipText = "Fibonacci Fan";
            Contract.Ensures(tooltipText != null);
            return tooltipText;
        } 

        public override bool IsValid()
        {
            // Casts to the shared TwoPointTickerBasedDrawingData type rather than FibonacciFanData
            // and reads only FirstValue and SecondValue. A DrawingData of an unrelated type throws
            // InvalidCastException.
            TwoPointTickerBasedDrawingData fibFanData = (TwoPointTickerBasedDrawingData)DrawingData;
            // Equal values make the fan invalid: 50 and 50 returns false, while 50 and 75 returns
            // true.
            if (fibFanData.FirstValue == fibFanData.SecondValue)
            {
                return false;
            }

            return true;
        }

        protected override bool IsInteractable()
        {
            return true;
        }
        #endregion

        /// <summary>
        /// Always the static style given to the base constructor. No other style is ever reported.
        /// </summary>
        protected override IcsDrawStyle ActiveDrawStyle { get { return InternalDrawStyle; } }

        /// <summary>
        /// Sets label 2 in addition to label 1, which the arc series does not. Entries are
        /// appended, so any existing contents of attrs stay in place.
        /// </summary>
        protected override void SetExtraAttributes(IList<string> attrs)
        {
            attrs.Add("SeriesLabel1Format=#.2f%");
            attrs.Add("SeriesLabel1FontHeight=12");
            attrs.Add("SeriesLabel1ColorFollowsSeriesColor=False");
            attrs.Add("SeriesLabel2Format=[>1](#.2F):([<-1](#.2F):(#.4F))");
            attrs.Add("SeriesLabel2FontHeight=12");
            attrs.Add("SeriesLabel2ColorFollowsSeriesColor=False");
            attrs.Add("InteractionHandleRasterMode=5");
            attrs.Add("InteractionHandleFGWidth=5");
        }
    }
}
