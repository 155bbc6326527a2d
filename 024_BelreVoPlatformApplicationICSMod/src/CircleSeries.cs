/*
 * Provides the circle drawing tool, which is defined by two points and drawn with one shared
 * ellipse style. It requests and processes no data of its own, and it counts as invalid when both
 * points are the same.
 */
using BelreVo.Interop.WelleDor;
using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;

namespace BelreVo.Platform.Application.ICS.Model
{

    /// <summary>
    /// Represents the ICS Circle Series type, which is a Drawing Series requiring two points
    /// </summary>
    public class CircleSeries : TwoPointDrawingSeries, IValidatable
    {
        /// <summary>
        /// One static style instance is shared by every circle, and ActiveDrawStyle returns that
        /// same instance.
        /// </summary>
        private static readonly IcsDrawStyle InternalDrawStyle = new IcsDrawStyle(LineDrawStyleCategory.Instance, DrawStyle.FC_DRAW_ELLIPSE);

        #region Initialization

        /// <summary>
        /// Default constructor for a Circle Series
        /// </summary>
        public CircleSeries(ICS_State state, CircleData data)
            : base(state, data, InternalDrawStyle)
        {
            // This runs after the base constructor has stored the state, the data and the draw
            // style.
            InitDrawingSeries();
        }

        #endregion

        #region Methods

        #region Public methods

        public override string SingleToolName { get { return "Circle"; } }

        public override string PluralToolName { get { return "Circles"; } }

        /// <summary>
        /// Both update hooks are empty, so this series adds nothing to the request group and
        /// handles nothing when an update comes back.
        /// </summary>
        public override void RequestUpdate(bool updateChildren, DataRequestGroup fqlRequests)
        {

        }

        public override void ProcessUpdate(bool updateChildren, DataRequestGroup fqlRequests)
        {

        }

        #endregion


        public override bool IsValid()
        {
            // The cast assumes the drawing data is two-point ticker-based data; any other type
            // throws InvalidCastException.
            var localData = (TwoPointTickerBasedDrawingData)DrawingData;

            // A circle is invalid only when both the time and the value match; for example, the
            // same time with values 10 and 12 is still valid.
            if (localData.UtcFirstDateTime == localData.UtcSecondDateTime &&
                localData.FirstValue == localData.SecondValue)
            {
                return false;
            }

            return true;
        }

        #region Protected Methods

        protected override string GenerateTooltipText()
        {
            return "Circle";
        }

        protected override bool IsInteractable()
        {
            return true;
        }

        protected override IcsDrawStyle ActiveDrawStyle { get { return InternalDrawStyle;} }

        protected override void SetExtraAttributes(IList<string> attrs)
        {
            // Adds this fixed attribute string to the list of extra attributes that the base class
            // passes on.
            attrs.Add("InteractionHandleRasterMode=6");
        }

        #endregion

        #endregion
    }

}
