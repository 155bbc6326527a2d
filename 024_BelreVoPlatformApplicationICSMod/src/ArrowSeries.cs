/*
 * Defines the arrow drawing tool as a two-point drawing series with one fixed arrow draw style
 * that is shared by every instance. The style is passed to the base constructor and also returned
 * as the active style. Data refresh does nothing here, and validation rejects an arrow whose two
 * points coincide in both time and value. Fixed arrow-geometry attributes are added on top of
 * whatever the base series emits.
 */
using BelreVo.Interop.WelleDor;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Model
{
    public class ArrowSeries : TwoPointDrawingSeries, IValidatable
    {
        /// <summary>
        /// One static style instance is handed to the base constructor and also returned by
        /// ActiveDrawStyle, so the two never disagree.
        /// </summary>
        private static readonly IcsDrawStyle InternalDrawStyle = new IcsDrawStyle(
            LineDrawStyleCategory.Instance,
            DrawStyle.FC_DRAW_ARROW);

        #region Constructors

        public ArrowSeries(ICS_State state, ArrowData data)
            : base(state, data, InternalDrawStyle)
        {
            // Runs after the base constructor has stored the state, data and style, so
            // initialisation can rely on all three.
            InitDrawingSeries();
        }

        #endregion Constructors



        #region IDrawPlotableSeries overrides
        public override String SingleToolName
        {
            get
            {
                Contract.Ensures(Contract.Result<string>() != null);
                return "Arrow";
            }
        }

        public override String PluralToolName
        {
            get
            {
                Contract.Ensures(Contract.Result<string>() != null);
                return "Arrows";
            }
        }

        /// <summary>
        /// Left empty: an arrow's data comes only from its two user-placed points, so there is
        /// nothing to request or process on refresh.
        /// </summary>
        public override void RequestUpdate(bool updateChildren, DataRequestGroup fqlRequests)
        {
        }

        public override void ProcessUpdate(bool updateChildren, DataRequestGroup fqlRequests)
        {
        }

        #endregion IDrawPlotableSeries overrides

        #region IValidatable Members

        /// <summary>
        /// Treats DrawingData as two-point ticker data; a different data type would make this cast
        /// throw InvalidCastException.
        /// </summary>
        public override bool IsValid()
        {
            var data = (TwoPointTickerBasedDrawingData)DrawingData;

            // An arrow is invalid only when both points match exactly. For example, equal times
            // with values 10 and 10 return false, while equal times with values 10 and 12 return
            // true.
            if (data.UtcFirstDateTime == data.UtcSecondDateTime)
            {
                if (data.FirstValue == data.SecondValue)
                {
                    return false;
                }
            }
            return true;
        }

        #endregion IValidatable Members

        #region DrawingPlotableSeries overrides

        protected override string GenerateTooltipText()
        {
            Contract.Ensures(Contract.Result<string>() != null);
            return "Arrow";
        }

        protected override bool IsInteractable()
        {
            return true;
        }

        protected override IcsDrawStyle ActiveDrawStyle
        {
            get { return InternalDrawStyle; }
        }

        /// <summary>
        /// Adds fixed name=value strings to the list the base series builds; each call appends all
        /// four entries again.
        /// </summary>
        protected override void SetExtraAttributes(IList<string> attrs)
        {
            attrs.Add("InteractionHandleRasterMode=6");
            attrs.Add("ArrowLengthScale=4");
            attrs.Add("ArrowSize=4");
            attrs.Add("ArrowWidthScale=4");
        }

        #endregion DrawingPlotableSeries overrides
    }
}
