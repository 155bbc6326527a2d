/*
 * Defines the Fibonacci arc drawing as a two-point drawing series. The constructor gives the base
 * class the shared state, the arc data and a fixed line draw style, then calls InitDrawingSeries.
 * The series fetches no data of its own, and it counts as valid only while its two data values
 * differ. SetExtraAttributes contributes fixed name=value strings for the label and the
 * interaction handle, and the tool names and tooltip are constant text.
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
    public class FibonacciArcSeries : TwoPointDrawingSeries, IValidatable
    {
        #region Public Properties

        public override string SingleToolName
        {
            get
            {
                string retSTName = "Fibonacci Arc";

                Contract.Ensures(retSTName != null);
                return retSTName;
            }
        }

        public override string PluralToolName
        {
            get
            {
                string retPTName = "Fibonacci Arcs";

                Contract.Ensures(retPTName != null);
                return retPTName;
            }
        }

        #endregion
        // End 'Public Properties' -----------------------------

        #region Constructors

        public FibonacciArcSeries(ICS_State state, FibonacciArcData data)
            : base(state, data, InternalDrawStyle)
        {
            // Runs after the base constructor has already received the draw style passed in above.
            InitDrawingSeries();
        }

        #endregion
        // End 'Constructors' -----------------------------

        #region Public Methods and Properties

        private static readonly IcsDrawStyle InternalDrawStyle =
            new IcsDrawStyle(LineDrawStyleCategory.Instance, DrawStyle.FC_DRAW_FIBARC);

        /// <summary>
        /// Adds nothing to fqlRequests, so this series never contributes a query to a data request
        /// group. ProcessUpdate likewise has nothing to apply.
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
            string tooltipText = "Fibonacci Arc";
            Contract.Ensures(tooltipText != null);
            return tooltipText;
        }

        public override bool IsValid()
        {
            // The cast requires DrawingData to be a FibonacciArcData. Any other type throws
            // InvalidCastException here.
            FibonacciArcData fibArcData = (FibonacciArcData)DrawingData;
            // Only exact equality fails: FirstValue 100 with SecondValue 100 returns false, while
            // 100 with 120 returns true.
            if (fibArcData.FirstValue == fibArcData.SecondValue)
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
        /// Returns the same static style that was passed to the base constructor, so the active
        /// style never changes for this series.
        /// </summary>
        protected override IcsDrawStyle ActiveDrawStyle { get { return InternalDrawStyle; } }

        /// <summary>
        /// Appends to the caller's list instead of replacing it, so entries already in attrs are
        /// kept. Each entry is a name=value string.
        /// </summary>
        protected override void SetExtraAttributes(IList<string> attrs)
        {
            attrs.Add("SeriesLabel1Format=#.2f%");
            attrs.Add("SeriesLabel1FontHeight=12");
            attrs.Add("SeriesLabel1FontEscapement=2900");
            attrs.Add("SeriesLabel1ColorFollowsSeriesColor=False");
            attrs.Add("InteractionHandleRasterMode=5");
            attrs.Add("InteractionHandleFGWidth=5");
        }
    }
}
