/*
 * Defines the Gann fan drawing as a two-point drawing series with a fixed line draw style. The
 * constructor only passes state, data and style to the base class and calls InitDrawingSeries,
 * leaving IsExtended untouched. Both update hooks add no data requests. The series is valid only
 * while its two values differ, and its only extra attributes are the two interaction handle
 * settings.
 */
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Interop.WelleDor;
using FDPL = BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;

namespace BelreVo.Platform.Application.ICS.Model
{
    public class GannFanSeries : TwoPointDrawingSeries, IValidatable
    {
        #region Public Properties

        public override string SingleToolName
        {
            get
            {
                string retSTName = "Gann Fan";

                Contract.Ensures(retSTName != null);
                return retSTName;
            }
        }

        public override string PluralToolName
        {
            get
            {
                string retPTName = "Gann Fans";

                Contract.Ensures(retPTName != null);
                return retPTName;
            }
        }

        #endregion


        /// <summary>
        /// Static, so it is initialized before the constructor hands it to the base class and is
        /// shared by all Gann fans.
        /// </summary>
        private static readonly IcsDrawStyle InternalDrawStyle =
            new IcsDrawStyle(LineDrawStyleCategory.Instance, DrawStyle.FC_DRAW_GANNFAN);

        public GannFanSeries(ICS_State state, GannFanData data)
            : base(state, data, InternalDrawStyle)
        {
            // The only setup step here. Unlike the Fibonacci fan, no IsExtended value is assigned
            // afterwards.
            InitDrawingSeries();
        }

        /// <summary>
        /// Leaves fqlRequests unchanged, so the Gann fan never adds a query to a request group.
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

        #region Methods       

        protected override string GenerateTooltipText()
        {
            string tooltipText = "Gann Fan";
            Contract.Ensures(tooltipText != null);
            return tooltipText;
        }

        public override bool IsValid()
        {
            // The cast requires DrawingData to derive from TwoPointTickerBasedDrawingData,
            // otherwise it throws InvalidCastException.
            TwoPointTickerBasedDrawingData gannFanData = (TwoPointTickerBasedDrawingData)DrawingData;
            // Identical values fail: 20 and 20 returns false, while 20 and 25 returns true.
            if (gannFanData.FirstValue == gannFanData.SecondValue)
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

        protected override IcsDrawStyle ActiveDrawStyle { get { return InternalDrawStyle; } }

        /// <summary>
        /// Adds only the two interaction handle entries and no label settings, appending them to
        /// whatever attrs already holds.
        /// </summary>
        protected override void SetExtraAttributes(IList<string> attrs)
        {
            attrs.Add("InteractionHandleRasterMode=5");
            attrs.Add("InteractionHandleFGWidth=5");
        }
    }
}
