/*
 * Defines the rectangle drawing tool, a two-point drawing series built on the rectangle draw
 * style. It fetches no data of its own, so both update hooks are empty. It reports itself as
 * interactable, asks for a rectangular interaction handle, and counts as invalid when its two
 * points coincide.
 */
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using BelreVo.Interop.WelleDor;

using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.Axis;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// The rectangle tool is drawn by choosing two points on the chart. Those two points form an outline around the range and the rectangle is draw in the middle.
    /// </summary>
    public class RectangleSeries : TwoPointDrawingSeries, IValidatable
    {
        private static readonly IcsDrawStyle InternalDrawStyle = new IcsDrawStyle(LineDrawStyleCategory.Instance, DrawStyle.FC_DRAW_RECT);

        #region constructors

        public RectangleSeries(ICS_State state, RectangleData data)
            : base(state, data, InternalDrawStyle)
        {
            // Runs after the base constructor, so the drawing data and draw style are already in
            // place when the series is initialised.
            InitDrawingSeries();
        }

        #endregion

        #region properties and methods
        override public string SingleToolName => "Rectangle";
        override public string PluralToolName => "Rectangles";

        public override void RequestUpdate(bool updateChildren, DataRequestGroup fqlRequests)
        {
        }

        public override void ProcessUpdate(bool updateChildren, DataRequestGroup fqlRequests)
        {
        }

        public override bool IsValid()
        {
            var myDD = (RectangleData)DrawingData;

            // Both the date and the value must match for the rectangle to be invalid; points that
            // share a date but have values 10 and 12 still count as valid.
            if (myDD.UtcFirstDateTime == myDD.UtcSecondDateTime && myDD.FirstValue == myDD.SecondValue)
            {
                return false;
            }
            else
            {
                return true;
            }
        }

        protected override string GenerateTooltipText()
        {
            return this.SingleToolName;
        }

        protected override bool IsInteractable()
        {
            return true;
        }

        /// <summary>
        /// Returns the same static style that was handed to the base constructor.
        /// </summary>
        protected override IcsDrawStyle ActiveDrawStyle => InternalDrawStyle;

        protected override void SetExtraAttributes(IList<string> attrs)
        {
            // Appends to the caller's list rather than replacing it.
            attrs.Add("InteractionHandleRasterMode=6"); //to make the handle rectangular
        }
        #endregion
    }
}
