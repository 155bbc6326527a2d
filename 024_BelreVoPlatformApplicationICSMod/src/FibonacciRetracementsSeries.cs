/*
 * Defines the Fibonacci retracements drawing as a two-point drawing series whose extended state
 * lives in the drawing data. The constructor copies the data's IsStretched flag into IsExtended
 * before calling InitDrawingSeries. ToggleDataExtended flips that flag later, keeps IsExtended in
 * step, and raises a menu-changed event on the chart. The series also returns a custom attribute
 * blacklist holding ExtendLine. As with the other two-point series, it requests no data, is valid
 * only while its two values differ, and appends fixed label and handle attributes.
 */
using System.Collections.Generic;
using System.Collections;
using System.Diagnostics.Contracts;

using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Interop.WelleDor;
using BelreVo.Platform.Application.ICS.General;

using FDPL = BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;

namespace BelreVo.Platform.Application.ICS.Model
{
    public class FibonacciRetracementsSeries : TwoPointDrawingSeries, IValidatable
    {
        #region Class Constants and Fields

        /// <summary>
        /// Backing set for CustomAttributeBlacklist. It holds only ExtendLine, while stretching is
        /// driven by the data's IsStretched flag through ToggleDataExtended.
        /// </summary>
        private readonly HashSet<string> _customAttributeBlackList = new HashSet<string> {"ExtendLine"};

        #endregion

        #region Public Properties

        public override string SingleToolName
        {
            get
            {
                string retSTName = "Fibonacci Retracements";

                Contract.Ensures(retSTName != null);
                return retSTName;
            }
        }

        public override string PluralToolName
        {
            get
            {
                string retPTName = "Fibonacci Retracements";

                Contract.Ensures(retPTName != null);
                return retPTName;
            }
        }

        #endregion
        // End 'Public Properties' -----------------------------

        #region Constructors

        public FibonacciRetracementsSeries(ICS_State state, FibonacciRetracementsData data)
            : base(state, data, InternalDrawStyle)
        {
            // Copied from the data before InitDrawingSeries runs, so the series starts in the
            // extended state the data records. The fan and time series instead set IsExtended
            // after that call.
            IsExtended = data.IsStretched;
            InitDrawingSeries();
        }

        #endregion
        // End 'Constructors' -----------------------------

        #region Public Methods and Properties

        private static readonly IcsDrawStyle InternalDrawStyle =
            new IcsDrawStyle(LineDrawStyleCategory.Instance, DrawStyle.FC_DRAW_FIBRETRACEMENTS);

        /// <summary>
        /// Contributes no query to fqlRequests. The retracement levels come only from the two
        /// drawing values.
        /// </summary>
        public override void RequestUpdate(bool updateChildren, DataRequestGroup fqlRequests)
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
            string tooltipText = "Fibonacci Retracements";
            Contract.Ensures(tooltipText != null);
            return tooltipText;
        }

        public override bool IsValid()
        {
            // Requires DrawingData to derive from TwoPointTickerBasedDrawingData, otherwise the
            // cast throws InvalidCastException.
            TwoPointTickerBasedDrawingData fibData = (TwoPointTickerBasedDrawingData)DrawingData;
            // Retracements between equal values are rejected: 10 and 10 returns false, while 10
            // and 12 returns true.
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
        /// Returns the same set instance on every call, so a caller that modifies it changes what
        /// later calls on this series see.
        /// </summary>
        protected override HashSet<string> CustomAttributeBlacklist()
        {
            return _customAttributeBlackList;
        }

        /// <summary>
        /// Reports that this series can switch its extended state, which ToggleDataExtended below
        /// carries out.
        /// </summary>
        protected override bool SupportsDataExtended()
        {
            return true;
        }

        protected override void ToggleDataExtended()
        {
            // The cast requires FibonacciRetracementsData, since IsStretched is read and written
            // on that type.
            var data = (FibonacciRetracementsData)DrawingData;
            // Flips the stored flag first, for example false becomes true, then copies it to
            // IsExtended so the two agree after each toggle.
            data.IsStretched = !data.IsStretched;
            IsExtended = data.IsStretched;
            // The menu info is gathered after both flags have changed. The event carries the
            // series Name so listeners can tell which series' menu changed.
            _state.GetIcsChart().RaiseChartEvent(new SeriesMenuChangedArgs(Name, GetMenuInfo()));
        }

        #endregion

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
